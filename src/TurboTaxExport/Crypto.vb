Imports System.Security.Cryptography
Imports System.Text

Namespace TurboTaxExport
''' <summary>
''' Settings values that an administrator stores protected: Base64 of a ProtectedData blob made for
''' the current user.
''' </summary>
Module Crypto
    Function Decrypt(ByVal sProtected As String) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(sProtected), Nothing, DataProtectionScope.CurrentUser))
    End Function
End Module
End Namespace
