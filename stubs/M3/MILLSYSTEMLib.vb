' Stand-in for the M3 COM library MILLSYSTEMLib (no COM here): plain classes with only the members
' that the program calls. They read and write the M3 database through System.Data.SqlClient with the
' connection string given to System.Load; the SpecRunner job writes a plain MMREF-style file.
Imports System.Data.SqlClient
Imports System.IO
Imports MILLCOMPANYLib

Namespace MILLSYSTEMLib
Public Class System
    Private _dsn As String
    Friend ReadOnly Jobs As New Dictionary(Of String, SJob)

    Public Sub Load(ByVal dsn As String, ByVal flags As Integer)
        _dsn = dsn
    End Sub
    ''' <summary>Sign-in stand-in: the session entity names the user given.</summary>
    Public Function Login(ByVal userName As String, ByVal password As String) As Entity
        Dim session As New Entity
        session.Values("userName") = userName
        Return session
    End Function
    ''' <summary>Runs a query with @p0, @p1... as parameters; DBNull comes back as Nothing.</summary>
    Friend Function Query(ByVal sql As String, ParamArray values() As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using conn As New SqlConnection(_dsn), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Using reader As SqlDataReader = cmd.ExecuteReader
                While reader.Read
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For c As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(c)) = If(reader.IsDBNull(c), Nothing, reader.GetValue(c))
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function
    Public Function Entities(ByVal where As String) As IMPICollection
        Dim companies As New MPICollection
        For Each row In Query("SELECT co, name, ein FROM CInfo WHERE " & where)
            Dim company As New Company With {.co = row("co"), .name = row("name"), .ein = row("ein")}
            For Each srv In Query("SELECT service, startDate, endDate, options FROM CService WHERE co = @p0", company.co)
                company.Services.Add(New CService With {.service = srv("service"), .startDate = srv("startDate"), .endDate = srv("endDate"), .options = srv("options")})
            Next
            companies.Add(company)
        Next
        Return companies
    End Function
    Public ReadOnly Property TaxPrepInfo As IMPICollection
        Get
            Dim records As New MPICollection
            For Each row In Query("SELECT * FROM STaxPrepInfo")
                records.Add(New IMPISTaxPrepInfo With {.taxPrepCode = row("taxPrepCode"), .transmitterEIN = row("transmitterEIN"),
                    .transmitterName = row("transmitterName"), .transmitterAddress = row("transmitterAddress"), .transmitterCity = row("transmitterCity"),
                    .transmitterState = row("transmitterState"), .transmitterZip = row("transmitterZip"), .transmitterContact = row("transmitterContact"),
                    .transmitterPhone = row("transmitterPhone"), .reserved1 = row("reserved1")})
            Next
            Return records
        End Get
    End Property
    Public Function TaxFormProcesses(ByVal periodEnd As Date, ByVal where As String, ByVal order As String) As IMPICollection
        Dim processes As New MPICollection
        For Each row In Query("SELECT guidColumn FROM STaxFormProcess WHERE periodEnd = @p0 AND " & where & " " & order, periodEnd.ToString("MM/dd/yyyy"))
            processes.Add(GetEntity("MillSystem.STaxFormProcess", row("guidColumn"), 0))
        Next
        Return processes
    End Function
    Public Function SSpec(ByVal where As String, ByVal order As String) As IMPICollection
        Dim specs As New MPICollection
        For Each row In Query("SELECT specId FROM SSpec WHERE " & where & " " & order)
            specs.Add(New SSpec With {.specId = row("specId")})
        Next
        Return specs
    End Function
    Public ReadOnly Property JobManager As SJobManager
        Get
            Return New SJobManager(Me)
        End Get
    End Property
    Public Function GetEntity(ByVal entityName As String, ByVal id As String, ByVal flags As Integer) As Object
        If entityName = "MillSystem.SJob" Then Return Jobs(id)
        Dim row = Query("SELECT calculationDate, dataField FROM STaxFormProcess WHERE guidColumn = @p0", id)(0)
        Return New STaxFormProcess(Me) With {.guidColumn = id, .calculationDate = row("calculationDate"), .dataField = row("dataField")}
    End Function
End Class

Public Class Entity
    Friend ReadOnly Values As New Dictionary(Of String, String)
    Default Public ReadOnly Property Item(ByVal name As String) As String
        Get
            Return Values(name)
        End Get
    End Property
End Class

Public Class IMPISTaxPrepInfo
    Implements IMPIEntity
    Public taxPrepCode, transmitterEIN, transmitterName, transmitterAddress, transmitterCity, transmitterState,
        transmitterZip, transmitterContact, transmitterPhone, reserved1 As String
End Class

Public Class SSpec
    Implements IMPIEntity
    Public Property specId As String
End Class

Public Class STaxFormProcess
    Implements IMPIEntity
    Private ReadOnly _system As System
    Friend Sub New(ByVal owner As System)
        _system = owner
    End Sub
    Public Property guidColumn As String
    Public Property calculationDate As Date
    Public Property dataField As String
    Public Sub SaveChanges()
        _system.Query("UPDATE STaxFormProcess SET dataField = @p0, calculationDate = @p1 WHERE guidColumn = @p2",
                      dataField, calculationDate.ToString("yyyy-MM-dd HH:mm:ss.fff"), guidColumn)
    End Sub
End Class

Public Class SJobResults
    Public Property errorLog As String = ""
    Public Property progressLog As String = ""
End Class

Public Class SJob
    Public Property state As String = "active"
    Public ReadOnly Property results As New SJobResults
    Public Sub Refresh()
    End Sub
End Class

Public Class SJobManager
    Private ReadOnly _system As System
    Friend Sub New(ByVal owner As System)
        _system = owner
    End Sub
    ''' <summary>
    ''' Runs the job at once. SpecRunner writes the W-2s of the company and period to the file named
    ''' by "filename" (RA preparer, RE employer, an RW line per employee, RT count, RF) and a count to
    ''' "TransmittalReport"; a specid that names no spec ends the job in error.
    ''' </summary>
    Public Function SubmitJob(ByVal jobName As String, ByVal co As String, ByVal props As String, ByVal flags As Integer, ByVal owner As String, ByVal state As String) As String
        Dim prop As New Dictionary(Of String, String)
        For Each pair As String In props.Split("&"c)
            prop(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("=") + 1)
        Next
        Dim job As New SJob
        Dim id As String = Guid.NewGuid.ToString
        _system.Jobs(id) = job
        job.results.progressLog = "SpecRunner " & co & " started" & vbCrLf
        If _system.Query("SELECT specId FROM SSpec WHERE specId = @p0", prop("specid")).Count = 0 Then
            job.results.errorLog = "Spec '" & prop("specid") & "' not found"
            job.state = "error"
            Return id
        End If
        Dim w2s = _system.Query("SELECT CInfo.ein, EInfo.ssn, CTaxForm.DataField FROM CInfo JOIN EInfo ON EInfo.co = CInfo.co" _
            & " JOIN CTaxForm ON CTaxForm.co = EInfo.co AND CTaxForm.id = EInfo.id" _
            & " WHERE CInfo.co = @p0 AND CTaxForm.taxForm = 'W2' AND CTaxForm.periodEnd = @p1 ORDER BY EInfo.ssn", co, prop("MMRefYearEnd"))
        Using file As New StreamWriter(prop("filename"))
            file.WriteLine("RA" & prop("MMRefPreparer"))
            file.WriteLine("RE" & _system.Query("SELECT ein FROM CInfo WHERE co = @p0", co)(0)("ein"))
            For Each w2 In w2s
                Dim wages As String = "0"
                For Each field As String In (w2("DataField") & "").Split("&"c)
                    If field.StartsWith("FedWages=") Then wages = field.Substring(9)
                Next
                file.WriteLine("RW" & Replace(w2("ssn"), "-", "") & wages)
            Next
            file.WriteLine("RT" & w2s.Count)
            file.WriteLine("RF")
        End Using
        IO.File.WriteAllText(prop("TransmittalReport"), "Company " & co & ": " & w2s.Count & " W-2s" & vbCrLf)
        job.results.progressLog &= w2s.Count & " W-2s written to " & prop("filename")
        job.state = "done"
        Return id
    End Function
End Class
End Namespace
