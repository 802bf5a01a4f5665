' Stand-in for the administrator's tool: prints a value as the credential settings store it
' (Base64 of a ProtectedData blob for the current user), as Crypto.Decrypt reads it.
' Usage: Protect.exe <value>
Imports System.Security.Cryptography
Imports System.Text

Module Protect
    Sub Main(ByVal args() As String)
        Console.WriteLine(Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(args(0)), Nothing, DataProtectionScope.CurrentUser)))
    End Sub
End Module
