' Declares a COM-imported collection interface whose entries are fetched by one or two variant
' keys and can be walked with For Each.
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace MILLCOMPANYLib
''' <summary>
'''IMPICollection
'''</summary>
<ComImportAttribute(),  _
 GuidAttribute("17E61D44-6C27-11D2-BCC0-0000E82BB3D5")>  _
Public Interface IMPICollection
    Inherits IEnumerable
    
    ''' <summary>
    ''' DispId 0 makes Item the default dispatch member, so callers can index the collection
    ''' directly; both keys marshal as VARIANT, and key2 may be omitted.
    ''' </summary>
    <DispIdAttribute(0)>  _
    Default ReadOnly Property Item(<InAttribute(),  _
     MarshalAsAttribute(UnmanagedType.Struct)> ByVal key As Object,  _
            <InAttribute(),  _
            OptionalAttribute(),  _
            MarshalAsAttribute(UnmanagedType.Struct)> Optional ByVal key2 As Object = Nothing) As <MarshalAsAttribute(UnmanagedType.Interface)> IMPIEntity
    
    ''' <summary>
    ''' DispId -4 is the standard COM enumerator slot; the custom marshaler converts the returned
    ''' IEnumVARIANT into a .NET IEnumerator.
    ''' </summary>
    <DispIdAttribute(-4)>  _
    Shadows Function GetEnumerator() As <MarshalAsAttribute(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Vers"& _ 
        "ion=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator
End Interface
End Namespace
