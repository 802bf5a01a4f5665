' Stand-in for the M3 COM library MILLCOMPANYLib (no COM here): plain classes with only the members
' that the program calls, filled from the M3 database by the MILLSYSTEMLib stand-in.
Namespace MILLCOMPANYLib
Public Interface IMPIEntity
End Interface

Public Class MPICollection
    Implements IMPICollection
    Private ReadOnly _items As New List(Of IMPIEntity)
    Friend Sub Add(ByVal item As IMPIEntity)
        _items.Add(item)
    End Sub
    Default Public ReadOnly Property Item(ByVal key As Object, Optional ByVal key2 As Object = Nothing) As IMPIEntity Implements IMPICollection.Item
        Get
            Return _items(CInt(key))
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IMPICollection.GetEnumerator, IEnumerable.GetEnumerator
        Return _items.GetEnumerator
    End Function
End Class

Public Class Company
    Implements IMPIEntity
    Public Property co As String
    Public Property name As String
    Public Property ein As String
    Public ReadOnly Property Services As New MPICollection
End Class

Public Class CService
    Implements IMPIEntity
    Public Property service As String
    Public Property startDate As Date
    Public Property endDate As Date
    Public Property options As String
End Class
End Namespace
