' Logs into the M3 system through the MILLSYSTEMLib objects and serves one period end: it finds W2
' tax form processes, runs SpecRunner jobs and writes results back. The constructor must run
' first, because every method uses _M3System. A failed login sets it to Nothing, so later calls
' throw. GetCompanies and GetTaxFormProcess both use the configured service's options value as a
' date threshold, and UpdateCompanyService rewrites that value. Most methods send errors to
' Main.ErrorHandler and return a default: an empty or partial list, Nothing or False. Option
' Compare Text makes every = on strings here ignore case, including the job state checks.
Option Compare Text
Imports System.Data.SqlClient
Namespace TurboTaxExport
Public Class M3Interface
    Private Property _M3System As MILLSYSTEMLib.System
    Private Property _PeriodEnd As String
    Public Sub New(ByVal sPeriodEnd As String)
        Try
            _M3System = New MILLSYSTEMLib.System
            _M3System.Load(My.Settings.M3DSN, 0)
            ' The user name and password are stored encrypted in settings and decrypted only for
            ' this call.
            Dim sessionEntity As MILLSYSTEMLib.Entity = _M3System.Login(Crypto.Decrypt(My.Settings.M3UserName), Crypto.Decrypt(My.Settings.M3Password))
            ' A missing session, or a session whose userName is blank, counts as a failed login.
            ' _PeriodEnd is still stored afterwards.
            If sessionEntity Is Nothing Then
                _M3System = Nothing
            Else
                If sessionEntity.Item("userName") = "" Then _M3System = Nothing
            End If
            _PeriodEnd = sPeriodEnd
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "New M3 Interface")
        End Try
    End Sub
    Public Function GetCompanies() As List(Of MILLCOMPANYLib.Company)
        Dim alCompaniesList As New List(Of MILLCOMPANYLib.Company)
        Dim sDateTimeConversion As String
        Dim sEntities As String
        Try
            ' Turns the service's options column into a date. Text that parses as a date is used
            ' as is. NULL, blank or any other text becomes '1899-12-31', so for example options
            ' 'abc' lets every calculation date pass.
            sDateTimeConversion = "(CASE WHEN ISDATE(CONVERT(VARCHAR, options)) = 1 THEN CONVERT(VARCHAR, options)" _
                                & " WHEN ISDATE(CONVERT(VARCHAR, options)) = 0 THEN (CASE WHEN options IS NULL THEN '1899-12-31 00:00:00.000'" _
                                & " WHEN REPLACE(CONVERT(VARCHAR, options), ' ', '') = '' THEN '1899-12-31 00:00:00.000'" _
                                & " ELSE '1899-12-31 00:00:00.000' END) END)"

            ' Keeps parent companies (co = parentCompany) that meet two tests. The configured
            ' service must be active today with an options date not in the future. A W2 process
            ' for the period end must also have been calculated after the options date of the
            ' first active service row. Single quotes are doubled so each value stays one SQL
            ' literal.
            sEntities = "CInfo.co = CInfo.parentCompany" _
                & " AND EXISTS (SELECT CService.co FROM CService" _
                & " WHERE CInfo.co = CInfo.parentCompany" _
                & " AND CService.co = CInfo.co" _
                & " AND CService.service = '" & Replace(My.Settings.ServiceName, "'", "''") & "'" _
                & " AND CService.startDate <= GETDATE()" _
                & " AND CService.endDate >= GETDATE()" _
                & " AND " & sDateTimeConversion & " <= GETDATE())" _
                & " AND EXISTS (SELECT STaxFormProcess.co" _
                & " FROM STaxFormProcess" _
                & " WHERE STaxFormProcess.co = CInfo.co" _
                & " AND STaxFormProcess.periodEnd = '" & Replace(_PeriodEnd, "'", "''") & "'" _
                & " AND STaxFormProcess.taxForm = 'W2'" _
                & " AND STaxFormProcess.calculationDate > (SELECT top 1 " & sDateTimeConversion _
                & " FROM CService" _
                & " WHERE CService.co = CInfo.co" _
                & " AND CService.service = '" & Replace(My.Settings.ServiceName, "'", "''") & "'" _
                & " AND CService.startDate <= GETDATE()" _
                & " AND CService.endDate >= GETDATE() ))"

            ' Each entity is copied into the list, so an error partway through returns the
            ' companies read so far.
            For Each M3Company As MILLCOMPANYLib.Company In _M3System.Entities(sEntities)
                alCompaniesList.Add(M3Company)
            Next
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "Get Companies")
        End Try
        Return alCompaniesList
    End Function
    ''' <summary>
    ''' Returns the taxPrepCode of the first TaxPrepInfo record whose nine transmitter fields are
    ''' all non-blank, or "No-Good-TPCode-Found" if there is none. It has no Try, so errors reach
    ''' the caller.
    ''' </summary>
    Public Function GetTPCode() As String
        Dim tpCode As String = "No TPCode"
        Dim bGoodCode As Boolean = False
        For Each tpInfo As MILLSYSTEMLib.IMPISTaxPrepInfo In _M3System.TaxPrepInfo
            ' Once a complete record has been found, later records are skipped.
            If Not bGoodCode Then
                bGoodCode = True
                ' A Nothing field fails the check. Otherwise a field that is only whitespace
                ' fails. Each line can only clear the flag.
                If tpInfo.transmitterEIN Is Nothing Then bGoodCode = False Else If tpInfo.transmitterEIN.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterName Is Nothing Then bGoodCode = False Else If tpInfo.transmitterName.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterAddress Is Nothing Then bGoodCode = False Else If tpInfo.transmitterAddress.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterCity Is Nothing Then bGoodCode = False Else If tpInfo.transmitterCity.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterState Is Nothing Then bGoodCode = False Else If tpInfo.transmitterState.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterZip Is Nothing Then bGoodCode = False Else If tpInfo.transmitterZip.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterContact Is Nothing Then bGoodCode = False Else If tpInfo.transmitterContact.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.transmitterPhone Is Nothing Then bGoodCode = False Else If tpInfo.transmitterPhone.Trim.Length = 0 Then bGoodCode = False
                If tpInfo.reserved1 Is Nothing Then bGoodCode = False Else If tpInfo.reserved1.Trim.Length = 0 Then bGoodCode = False
                If bGoodCode Then tpCode = tpInfo.taxPrepCode
            End If
        Next
        If Not bGoodCode Then tpCode = "No-Good-TPCode-Found"
        Return tpCode
    End Function
    Public Function GetTaxFormProcess(ByVal M3Company As MILLCOMPANYLib.Company) As MILLSYSTEMLib.STaxFormProcess
        ' This default lets any calculation date pass when the service stores no options date, or
        ' text that is no date, as GetCompanies reads it.
        Dim dt As Date = CDate("01/01/1899")
        ' Uses the first service whose name matches the setting and whose date range covers the
        ' period end, not today. A _PeriodEnd that is not a date throws here, outside the Try.
        For Each srv As MILLCOMPANYLib.CService In M3Company.Services
            If srv.service.ToLower = My.Settings.ServiceName.ToLower And srv.startDate <= CDate(_PeriodEnd) And srv.endDate >= CDate(_PeriodEnd) Then
                'There is only ONE service configured between dates
                If IsDate(srv.options) Then dt = CDate(srv.options)
                Exit For
            End If
        Next
        Dim MillTFP As MILLSYSTEMLib.STaxFormProcess = Nothing
        Try
            ' dt goes into the filter through VB's default Date-to-String conversion. The loop
            ' keeps the last process returned, so no match gives Nothing.
            For Each tfp As MILLSYSTEMLib.STaxFormProcess In _M3System.TaxFormProcesses(CDate(_PeriodEnd), "co = '" & Replace(M3Company.co, "'", "''") & "' AND taxForm = 'W2' AND STaxFormProcess.calculationDate > '" & dt & "'", "")
                MillTFP = tfp
            Next
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "GetTaxFormProcess")
        End Try
        Return MillTFP
    End Function
    Public Function GetTaxSpecID(ByVal co As String) As String
        Dim TaxSpecID As String = Nothing
        Try
            ' Returns the specId of the last W2 / W2MMREF spec whose date range covers the period
            ' end. It returns Nothing if none matches or an error occurs.
            For Each TaxSpec As MILLSYSTEMLib.SSpec In _M3System.SSpec("label = 'W2' AND category='W2MMREF' AND startDate <= '" & Replace(_PeriodEnd, "'", "''") & "' AND endDate >= '" & Replace(_PeriodEnd, "'", "''") & "'", "Order by Label")
                TaxSpecID = TaxSpec.specId
            Next
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "GetTaxSpecID")
        End Try
        Return TaxSpecID
    End Function
    Public Function CreateNewJob(ByVal co As String, ByVal props As String, ByRef results As String, ByRef progresslog As String) As Boolean
        'Returns false if Job exited in ERROR, and successful results param
        Dim bResult As Boolean = True
        Dim M3JobMgr As MILLSYSTEMLib.SJobManager = Nothing
        Dim M3Job As MILLSYSTEMLib.SJob = Nothing
        Try
            M3JobMgr = _M3System.JobManager
            ' Submits a SpecRunner job for the company with the given properties, then reads back
            ' the job entity by its returned ID so its state can be polled.
            Dim M3JobID As String = M3JobMgr.SubmitJob("SpecRunner", co, props, 0, "", "active")
            M3Job = _M3System.GetEntity("MillSystem.SJob", M3JobID, 0)
            Dim sState As String = M3Job.state
            Dim iCount As Integer = 1
            Dim iMaxTimeOutCount As Integer = 0
            iMaxTimeOutCount = My.Settings.SpecRunnerTimeOut
            ' A setting of 0 means 900 polls. The loop starts at 1 and sleeps one second per pass,
            ' so it waits about 899 seconds. A negative setting is never reached, so the loop then
            ' ends only on a final state.
            If iMaxTimeOutCount = 0 Then iMaxTimeOutCount = 900

            Do Until sState = "done" _
                  Or sState = "warning" _
                  Or sState = "error" _
                  Or iCount = iMaxTimeOutCount
                M3Job.Refresh()
                sState = M3Job.state
                System.Threading.Thread.Sleep(1000)
                iCount += 1
            Loop
            ' Only the count is tested, so reaching the limit returns False even when the last
            ' refresh showed a final state. Exit Try still reaches the COM release below.
            If iCount >= iMaxTimeOutCount Then
                ' Job Timeout  - Most likely PROBLEM
                Main.ErrorHandler("SpecRunner job timed out!", "CreateNewJob")
                bResult = False
                Exit Try
            End If
            Select Case sState
                Case "done"
                    bResult = True
                    results = ""
                ' A warning counts as success but leaves results and progresslog as the caller
                ' passed them in.
                Case "warning"
                    bResult = True
                ' For an error, the job's error log and progress log are returned through the
                ' ByRef parameters.
                Case "error"
                    With M3Job.results
                        results = .errorLog
                        progresslog = .progressLog
                    End With
                    bResult = False
            End Select
        Catch ex As Exception
            bResult = False
            Main.ErrorHandler(ex.ToString, "CreateNewJob")
        End Try
        ' COM references are released on every path, including timeouts and exceptions, instead of
        ' waiting for garbage collection.
        If M3JobMgr IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(M3JobMgr) Then Runtime.InteropServices.Marshal.ReleaseComObject(M3JobMgr)
        If M3Job IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(M3Job) Then Runtime.InteropServices.Marshal.ReleaseComObject(M3Job)
        Return bResult
    End Function
    Public Function UpdateCompanyService(ByVal M3Company As MILLCOMPANYLib.Company, ByVal newOptions As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Bypasses the M3 objects and connects straight to the database with Windows
            ' integrated authentication.
            Dim connString As String = "Initial Catalog=" & My.Settings.M3Database _
                                     & ";Data Source=" & My.Settings.M3SQLServer _
                                     & "; Integrated Security=SSPI;"
            Using sqlConn As New SqlConnection(connString)
                Dim sqlCmd As SqlCommand = sqlConn.CreateCommand
                ' Updates only the service rows for this company and the configured service that
                ' are active today. The new value becomes the options date threshold that
                ' GetCompanies and GetTaxFormProcess read. It returns True only if at least one
                ' row changed. Nothing values are sent as empty strings.
                sqlCmd.CommandText = "UPDATE [CService]" _
                                & " SET [options] = @options" _
                                & " WHERE [co] = @co" _
                                & " AND [service] = @service" _
                                & " AND [startDate] <= GETDATE()" _
                                & " AND [endDate] >= GETDATE()"
                sqlCmd.Parameters.AddWithValue("@options", If(newOptions, ""))
                sqlCmd.Parameters.AddWithValue("@co", If(M3Company.co, ""))
                sqlCmd.Parameters.AddWithValue("@service", If(My.Settings.ServiceName, ""))
                sqlConn.Open()
                If sqlCmd.ExecuteNonQuery > 0 Then bResult = True
            End Using
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "UpdateCompanyService")
        End Try
        Return bResult
    End Function
    Public Function UpdateSTaxFormProcess(ByVal stfpGuid As String, ByVal oldDataField As String, ByVal oldCalculationDate As DateTime) As Boolean
        Dim bResult As Boolean = False
        Dim M3TFP As MILLSYSTEMLib.STaxFormProcess = Nothing
        Try
            ' Loads the process by its GUID, then overwrites dataField and calculationDate and
            ' saves. If no entity comes back, the property set throws and the method returns
            ' False.
            M3TFP = _M3System.GetEntity("MillSystem.STaxFormProcess", stfpGuid, 0)
            M3TFP.dataField = oldDataField
            M3TFP.calculationDate = oldCalculationDate
            M3TFP.SaveChanges()
            bResult = True
        Catch ex As Exception
            Main.ErrorHandler(ex.ToString, "UpdateSTaxFormProcess")
        End Try
        Return bResult
    End Function
End Class
End Namespace
