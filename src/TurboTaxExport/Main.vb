Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports MILLCOMPANYLib
Imports MILLSYSTEMLib
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

Namespace TurboTaxExport
''' <summary>
''' Runs as a console batch: Main prepares folders and the log, then ProcessCompanies walks each
''' company through an MMRef job. For each company, CreateStateFile writes a CSV of state, local,
''' box 12 and box 14 lines, CreateZipFile packs the Output folder and UploadFile posts the zip to
''' Intuit. All steps share the module fields below. Every call to ErrorHandler ends the whole
''' process, so one failing company stops the run rather than being skipped.
''' </summary>
Module Main

    ''' <summary>
    ''' Full path of this run's log file, set in Main; SendEmail reads it back when the log is
    ''' mailed.
    ''' </summary>
    Dim _LogFile As String
    ''' <summary>
    ''' Shared log writer; Main turns on AutoFlush so lines written before an error or exit stay in
    ''' the file.
    ''' </summary>
    Dim _swLog As StreamWriter                  '  Errors files
    ReadOnly sPeriodEnd As String = If(Date.Now.Month = 12, New Date(Date.Now.Year, 12, 31), New Date(Date.Now.Year - 1, 12, 31)).ToString("MM/dd/yyyy")
    ''' <summary>
    ''' Same year rule as sPeriodEnd, kept as a plain year string for the upload URL's taxYear
    ''' parameter.
    ''' </summary>
    ReadOnly TaxYear As String = If(Date.Now.Month = 12, Date.Now.Year, Date.Now.Year - 1).ToString
    ''' <summary>
    ''' Created in Main with the period end before ProcessCompanies runs; every helper that uses it
    ''' relies on that order.
    ''' </summary>
    Dim M3 As M3Interface = Nothing
    ''' <summary>
    ''' Filled by GetCompanies; ListCompanies and ProcessCompanies iterate it.
    ''' </summary>
    Dim CompanyList As List(Of MILLCOMPANYLib.Company) = Nothing
    ''' <summary>
    ''' Running total of employee rows read by CreateStateFile across all companies; Main mails the
    ''' log only when it is above zero.
    ''' </summary>
    Dim iTotCountW2s As Integer = 0
    '   All Class Dimension Statements
    Dim LogPath As String = ""
    ''' <summary>
    ''' These folder paths are derived from RootPath in Main and must be set before CleanUp,
    ''' CreateZipFile or UploadFile run.
    ''' </summary>
    Dim OutputPath As String = ""
    Dim UploadPath As String = ""
    Dim StagingPath As String = ""
    ''' <summary>
    ''' Test hosts come from settings; UploadFile uses them instead of the production hosts when
    ''' TestMode is on.
    ''' </summary>
    ReadOnly TestOAuthURL As String = My.Settings.TestOAuthURL
    ReadOnly TestUploadURL As String = My.Settings.TestUploadURL
    ReadOnly ProdOAuthURL As String = "https://oauth.platform.intuit.com"
    ReadOnly ProdUploadURL As String = "https://processbulkimport.api.intuit.com"

    ReadOnly sFromEmail As String = "programinfo@payrollvendor.example"
    ReadOnly sToEmail As String = "programinfo@payrollvendor.example"
    ''' <summary>
    ''' Default SMTP settings. Main replaces them with the configured server, port, SSL flag and
    ''' decrypted credentials when a server name and a positive port are set.
    ''' </summary>
    Dim sEmailUserName As String = "apikey"
    Dim sEmailPassword As String = "<SENDGRID_API_KEY>"
    Dim sEmailServer As String = "smtp.sendgrid.net"
    Dim iEmailPort As Integer = 587
    Dim bUseSSL As Boolean = True

    ''' <summary>
    ''' Order matters here: SMTP settings come first so ErrorHandler can mail, then the folders,
    ''' then the log, then CleanUp, then the M3Interface instance and finally ProcessCompanies.
    ''' </summary>
    Sub Main()

        ' The override applies only when there is both a non-blank server name and a port above
        ' zero. User name and password are each replaced only when non-blank, and both pass
        ' through Crypto.Decrypt.
        If My.Settings.EmailServerName.Trim <> String.Empty And My.Settings.EmailServerPort > 0 Then
            sEmailServer = My.Settings.EmailServerName.Trim
            iEmailPort = My.Settings.EmailServerPort
            bUseSSL = My.Settings.EmailUseSSL
            If My.Settings.EmailUserName.Trim <> String.Empty Then sEmailUserName = Crypto.Decrypt(My.Settings.EmailUserName.Trim)
            If My.Settings.EmailPassword.Trim <> String.Empty Then sEmailPassword = Crypto.Decrypt(My.Settings.EmailPassword.Trim)
        End If

        ' All working folders hang off RootPath: Log, Output, Upload and Staging.
        LogPath = Path.Combine(My.Settings.RootPath, "Log")
        OutputPath = Path.Combine(My.Settings.RootPath, "Output")
        UploadPath = Path.Combine(My.Settings.RootPath, "Upload")
        StagingPath = Path.Combine(My.Settings.RootPath, "Staging")

        ' A folder that cannot be created goes to ErrorHandler, which ends the run. The log writer
        ' does not exist yet at that point, so the mail calls inside ErrorHandler fail on it and
        ' only the console message remains.
        If Not Directory.Exists(LogPath) Then
            Try
                Directory.CreateDirectory(LogPath)
            Catch ex As Exception
                ErrorHandler("Error creating log folder: " & LogPath & vbCrLf & "ex.ToString = " & ex.ToString, "Creating Log Folder")
            End Try
        End If
        If Not Directory.Exists(OutputPath) Then
            Try
                Directory.CreateDirectory(OutputPath)
            Catch ex As Exception
                ErrorHandler("Error creating output file folder: " & OutputPath & vbCrLf & "ex.ToString = " & ex.ToString, "Creating Output Folder")
            End Try
        End If
        If Not Directory.Exists(UploadPath) Then
            Try
                Directory.CreateDirectory(UploadPath)
            Catch ex As Exception
                ErrorHandler("Error creating upload folder: " & UploadPath & vbCrLf & "ex.ToString = " & ex.ToString, "Creating Upload Folder")
            End Try
        End If
        If Not Directory.Exists(StagingPath) Then
            Try
                Directory.CreateDirectory(StagingPath)
            Catch ex As Exception
                ErrorHandler("Error creating staging folder: " & StagingPath & vbCrLf & "ex.ToString = " & ex.ToString, "Creating Staging Folder")
            End Try
        End If

        Try
            ' The log name carries a zero-padded timestamp: Right("0" & 5, 2) gives "05" and
            ' Right("0" & 11, 2) gives "11". The name therefore reads Log_yyyyMMdd_HHmmss.txt, and
            ' each run gets its own file unless two start in the same second.
            _LogFile = Path.Combine(LogPath, "Log_" & Now.Year & Right("0" & Now.Month, 2) & Right("0" & Now.Day, 2) & "_" & Right("0" & Now.Hour, 2) & Right("0" & Now.Minute, 2) & Right("0" & Now.Second, 2) & ".txt")
            _swLog = File.CreateText(_LogFile)
            _swLog.AutoFlush = True
        Catch ex As Exception
            ErrorHandler("Error creating log file: " & _LogFile & vbCrLf & "ex.ToString = " & ex.ToString, "Creating Log File")
        End Try
        ' If the log could not be created, ErrorHandler has already exited the process, so this
        ' write runs only with a valid writer.
        _swLog.WriteLine("Process started - " & Now.ToShortDateString & " " & Now.ToShortTimeString & "; Version: " & Assembly.GetExecutingAssembly.GetName.Version.ToString)

        ' Empties Output and Upload so leftovers from an earlier run are not zipped or uploaded.
        CleanUp()

        ' Must be constructed before ProcessCompanies, which calls GetCompanies and other members
        ' on this instance.
        M3 = New M3Interface(sPeriodEnd)
        ProcessCompanies()

        ' Counts employee rows, not companies; a company with no matching rows adds nothing.
        _swLog.WriteLine("Created files for " & iTotCountW2s & " W2s")

        _swLog.WriteLine("Process complete - " & Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString)
        ' The writer is closed before SendEmail(True) so the log file is complete when it is read
        ' into the mail body.
        _swLog.Close()

        ' A run that produced no rows sends no mail here; failures mail through ErrorHandler
        ' instead.
        If iTotCountW2s > 0 Then SendEmail(True)

    End Sub
    ''' <summary>
    ''' Loads the company list from the M3Interface instance and echoes it to the log;
    ''' ProcessCompanies calls this first.
    ''' </summary>
    Sub GetCompanies()

        CompanyList = M3.GetCompanies
        ListCompanies()

    End Sub
    ''' <summary>
    ''' Writes one log line per company in CompanyList; an empty list writes just the heading. A
    ''' missing list throws inside the Try and ends the run through ErrorHandler.
    ''' </summary>
    Sub ListCompanies()

        Try

            Dim M3Company As MILLCOMPANYLib.Company

            _swLog.WriteLine("List Eligible Companies")

            For Each M3Company In CompanyList
                _swLog.WriteLine("  Company: " & M3Company.co & " - " & M3Company.name)
            Next

        Catch ex As Exception
            ErrorHandler(ex.ToString, "List Companies")
        End Try

    End Sub
    ''' <summary>
    ''' Each company goes through these steps in order: time check, MMRef job, recording the
    ''' calculation date, clearing staged transmittal files and, when the job succeeds, building the
    ''' CSV. A CSV with rows is then zipped and uploaded. The service record is updated when there
    ''' were no rows or when the upload succeeded; a failed MMRef job updates nothing and the loop
    ''' moves on.
    ''' </summary>
    Sub ProcessCompanies()

        GetCompanies()

        ' ProcessStart stays fixed for the whole run; it is both the base of the time limit and
        ' the value passed to UpdateCompanyService.
        Dim ProcessStart As Date = Date.Now
        Dim ProcessEnd As Date = Date.Now

        ' One preparer code is fetched for the run and reused in every company's job properties.
        Dim TPCode As String = M3.GetTPCode

        For Each M3Company As MILLCOMPANYLib.Company In CompanyList
            Console.WriteLine("Processing Company: " & M3Company.co & " - " & M3Company.name)
            _swLog.WriteLine("***** Processing Company: " & M3Company.co & " - " & M3Company.name & " - " & Date.Now & " *****")
            Try
                ' Clears Output and Upload for each company, because CreateZipFile zips the whole
                ' Output folder and must only see this company's files.
                CleanUp()
                ProcessEnd = Date.Now
                ' DateDiff counts minute boundaries crossed since ProcessStart. Once it exceeds
                ' MaxProcessTime the sub returns and the remaining companies are not processed in
                ' this run. The check runs only before each company, so a single long company can
                ' still run past the limit.
                If DateDiff(DateInterval.Minute, ProcessStart, ProcessEnd) > My.Settings.MaxProcessTime Then
                    Return
                End If

                ' CalcDate is read here, before UpdateSTaxFormProcess is called further down, and
                ' that same value is passed back to it.
                Dim sTaxForm As STaxFormProcess = M3.GetTaxFormProcess(M3Company)
                Dim CalcDate As Date = sTaxForm.calculationDate
                Dim sDataField As String = sTaxForm.dataField
                Dim sProps As String = ""
                Dim SpecId As String = M3.GetTaxSpecID(M3Company.co)
                '   Output File for 1st Step
                Dim sPropsRawOutputFile As String = Path.Combine(OutputPath, "W2_Co_" & M3Company.co & "_EIN_" & Trim(M3Company.ein) & ".TXT")
                ' Both names embed the company code and the trimmed EIN. The raw output lands in
                ' Output and is later zipped with the CSV, while the transmittal report goes to
                ' Staging, outside the zip.
                Dim sStagedTRM As String = Path.Combine(StagingPath, "W2_Co_" & M3Company.co & "_EIN_" & Trim(M3Company.ein) & "_TRM.TXT")

                '   ****** Run MMRef *****
                sProps = String.Format("MMRefSubmittalType=0&filename={0}", sPropsRawOutputFile)
                ' Properties form an ampersand-joined key=value string. The company list is the
                ' code wrapped in %7C, the URL encoding of "|", so company 123 becomes %7C123%7C.
                sProps &= "&MMRefState=&MMRefFileType=&MMRefMaxSize=1400000&distributiontype=FILE&specid="
                sProps &= SpecId
                sProps &= "&MMRefSkipMQGE=0&path=\&MMRefFileLocation=\&job="
                sProps &= "&MMRefPreparer=" & TPCode.Trim & "&TransmittalReport=" & sStagedTRM
                sProps &= "&MMRefPrinter=&MMRefCompanies=%7C" & M3Company.co & "%7C&MMRefYearEnd=" & sPeriodEnd

                _swLog.WriteLine("Running MMREF job...")

                Dim sResults As String = ""
                Dim sProgressLog As String = ""
                ' sResults and sProgressLog are filled by the call and written to the log only
                ' when the job fails.
                Dim bMMRefSuccess As Boolean = M3.CreateNewJob(M3Company.co, sProps, sResults, sProgressLog)

                '   Update calculation date in stax form process
                M3.UpdateSTaxFormProcess(sTaxForm.guidColumn, sDataField, CalcDate)

                ' Transmittal reports are deleted after every job, whether it succeeded or not; a
                ' file that cannot be deleted is ignored.
                For Each s As String In Directory.GetFiles(StagingPath, "*_TRM.TXT")
                    Try
                        System.IO.File.Delete(s)
                    Catch ex As Exception
                    End Try
                Next

                If bMMRefSuccess Then
                    _swLog.WriteLine("MMREF job completed successfully.")


                    _swLog.WriteLine("Creating State File...")


                    Dim counter As Integer = 0
                    ' The lower bound is 30 minutes before the stored calculation date, so rows
                    ' recalculated in that window are included. counter comes back holding the
                    ' number of employee rows read for this company.
                    CreateStateFile(M3Company, sTaxForm.calculationDate.AddMinutes(-30), counter)

                    ' With no rows there is nothing to upload, so the company is marked serviced
                    ' straight away. With rows, it is marked only after CreateZipFile and
                    ' UploadFile both report success.
                    If counter > 0 Then
                        _swLog.WriteLine("Creating Zip File...")
                        If CreateZipFile(M3Company.co) Then
                            _swLog.WriteLine("Uploading Zip File...")
                            Dim bUploadSuccess As Boolean = UploadFile(M3Company.co)
                            If bUploadSuccess Then M3.UpdateCompanyService(M3Company, ProcessStart)
                        End If
                    Else
                        M3.UpdateCompanyService(M3Company, ProcessStart)
                    End If
                Else
                    ' On failure the property string, results and progress log are logged
                    ' together, and the service record is left as it was.
                    _swLog.WriteLine("MMREF job errored out for company " & M3Company.co & " - " & M3Company.name & vbCrLf & "Results: " & sResults & vbCrLf & "Props: " & sProps & vbCrLf & "Progress Log: " & sProgressLog)
                End If

            Catch ex As Exception
                ' Any exception ends the run through ErrorHandler, so later companies are not
                ' processed.
                ErrorHandler(ex.ToString, "Process Companies")
            End Try

        Next

    End Sub
    ''' <summary>
    ''' Deletes every file directly in Output and Upload but leaves Staging alone; a file that
    ''' cannot be deleted throws to the caller. Called once at start and again before each company.
    ''' </summary>
    Sub CleanUp()

        For Each sFileName As String In Directory.GetFiles(OutputPath, "*.*")
            File.Delete(sFileName)
        Next
        For Each sFileName As String In Directory.GetFiles(UploadPath, "*.*")
            File.Delete(sFileName)
        Next

    End Sub
    ''' <summary>
    ''' Builds this company's CSV in Output with one line per state, locality, box 12 item and box
    ''' 14 item of each employee. CalcDate is the lower bound on calculationDate. iCompanyCountW2s
    ''' and the module total each rise by one for every employee row read.
    ''' </summary>
    Sub CreateStateFile(M3Company As MILLCOMPANYLib.Company, CalcDate As String, ByRef iCompanyCountW2s As Integer)
        '   2017-Dec-12 - Changes for New M3 Schema
        Try
            ' Same folder as OutputPath, so CreateZipFile picks the file up; the file is named by
            ' company code.
            Dim sOutputFile As String = Path.Combine(My.Settings.RootPath, "Output", M3Company.co & "_IntuitW2.csv")
            Dim OutputFile As StreamWriter = File.CreateText(sOutputFile)

            '   Create first output file
            Dim ds1 As New DataSet
            ' Loads the box 12 lookup once per company: every staxw2fields row whose w2BoxCode
            ' contains "12", giving the data-type prefix to look for and the box code to write.
            Using c As New SqlConnection("Initial Catalog=" & My.Settings.M3Database & ";Data Source=" & My.Settings.M3SQLServer & "; Integrated Security=SSPI;")
                Dim adap1 As New SqlDataAdapter
                adap1.SelectCommand = New SqlCommand("Select w2BoxCode, dataType from staxw2fields where charindex('12',w2BoxCode)>0", c)
                adap1.Fill(ds1)
            End Using

            '   Open DB Connection
            Dim con As New SqlConnection("Initial Catalog=" & My.Settings.M3Database & ";Data Source=" & My.Settings.M3SQLServer & "; Integrated Security=SSPI;")

            '   Create a command object
            Dim cmd As SqlCommand = con.CreateCommand
            ' The first branch selects the company's own employees with a W2 form for this period.
            ' Their data field must mention FedWages, MedWages or SSWages, and their
            ' calculationDate must be on or after @calcDate.
            Dim SSql As String = "SELECT [CInfo].[ein], [EInfo].[ssn], [CTaxForm].[DataField], [CTaxForm].[W2_Box14], [CTaxForm].[Tax_State], [CTaxForm].[Tax_Local] " &
                                    "FROM [CInfo] " &
                                    "JOIN [EInfo] ON [CInfo].[co] = [EInfo].[co] " &
                                    "JOIN [CTaxForm] ON [EInfo].[co] = [CTaxForm].[co] AND [EInfo].[id] = [CTaxForm].[id] " &
                                    "WHERE [CInfo].[co] = @co " &
                                         "AND (CHARINDEX('FedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('MedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('SSWages', [CTaxForm].[DataField]) > 0) " &
                                         "AND [CTaxForm].[periodEnd] = @periodEnd " &
                                         "AND [CTaxForm].[taxForm] = 'W2' " &
                                         "AND [CTaxForm].[calculationDate] >= @calcDate "

            ' The second branch adds employees of companies whose parentCompany is this company.
            ' It skips any SSN already returned by the first branch, so an SSN found in both is
            ' reported once, from the parent.
            cmd.CommandText = SSql &
                                    "UNION ALL " &
                                    "SELECT [CInfo].[ein], [EInfo].[ssn], [CTaxForm].[DataField], [CTaxForm].[W2_Box14], [CTaxForm].[Tax_State], [CTaxForm].[Tax_Local] " &
                                    "FROM [CInfo] " &
                                    "JOIN [EInfo] ON [CInfo].[co] = [EInfo].[co] " &
                                    "JOIN [CTaxForm] ON [EInfo].[co] = [CTaxForm].[co] AND [EInfo].[id] = [CTaxForm].[id] " &
                                    "WHERE [CInfo].[parentCompany] = @co AND [CInfo].[co] != @co " &
                                        "AND (CHARINDEX('FedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('MedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('SSWages', [CTaxForm].[DataField]) > 0) " &
                                        "AND [CTaxForm].[periodEnd] = @periodEnd " &
                                        "AND [CTaxForm].[taxForm] = 'W2' " &
                                        "AND [CTaxForm].[calculationDate] >= @calcDate " &
                                        "AND [EInfo].[ssn] NOT IN " &
                                            "(SELECT [EInfo].[ssn] FROM [CInfo] " &
                                                "JOIN [EInfo] On [CInfo].[co] = [EInfo].[co] " &
                                                "JOIN [CTaxForm] On [EInfo].[co] = [CTaxForm].[co] And [EInfo].[id] = [CTaxForm].[id] " &
                                                "WHERE [CInfo].[co] = @co " &
                                                    "And (CHARINDEX('FedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('MedWages', [CTaxForm].[DataField]) > 0 OR CHARINDEX('SSWages', [CTaxForm].[DataField]) > 0) " &
                                                    "AND [CTaxForm].[periodEnd] = @periodEnd " &
                                                    "AND [CTaxForm].[taxForm] = 'W2' " &
                                                    "AND [CTaxForm].[calculationDate] >= @calcDate " &
                                            ")"
            ' Parameters are sent as varchar; a null company code or date string goes in as an
            ' empty string.
            cmd.Parameters.Add("@co", SqlDbType.VarChar, 10).Value = If(M3Company.co, "")
            cmd.Parameters.Add("@periodEnd", SqlDbType.VarChar, 10).Value = sPeriodEnd
            ' CalcDate arrives as text converted from a Date, and the database converts it when
            ' comparing it with calculationDate.
            cmd.Parameters.Add("@calcDate", SqlDbType.VarChar, 50).Value = If(CalcDate, "")

            con.Open()

            Dim dr As SqlDataReader = cmd.ExecuteReader()
            Dim EIN As String
            Dim SSN As String
            Dim DataField As String
            Dim tax_ST As String
            Dim tax_LO As String
            Dim StateCd As String
            ' These arrays are reassigned by Split on every row, so their declared sizes do not
            ' limit how many entries a field may hold.
            Dim BoxData(50) As String
            Dim TaxData(50) As String
            Dim LocalCd As String
            Dim LocalData(50) As String
            Dim W2EE_W_Box14 As String
            Dim W2EE_W_Box14_Data(20) As String
            ' Each reader row is one employee's W2 record and may write any number of CSV lines,
            ' including none.
            While dr.Read()
                '   Increase the count of W2s produced total and for this company
                iTotCountW2s += 1
                iCompanyCountW2s += 1

                ' A null EIN or SSN becomes nine spaces. Dashes are stripped from the SSN, so
                ' 111-22-3333 becomes 111223333.
                EIN = IIf(IsDBNull(dr.Item("EIN")), Space(9), dr.Item("EIN"))
                SSN = Replace(IIf(IsDBNull(dr.Item("SSN")), Space(9), dr.Item("SSN")), "-", "")
                '   DataField contains a long string in the form of code1=VALUE&code2=VALUE&...codeN=VALUE
                DataField = IIf(IsDBNull(dr.Item("dataField")), "", dr.Item("dataField"))
                ' Splitting an empty field gives a single empty entry; the DataField <> "" check
                ' further down keeps it from being processed.
                BoxData = DataField.Split("&")

                '   Process the state withholding info

                '   Tax_State contains a long string in the form of state1=VALUE&state2=VALUE&...stateN=VALUE
                tax_ST = IIf(IsDBNull(dr.Item("tax_State")), "", dr.Item("tax_State"))
                TaxData = tax_ST.Split("&")
                ' State keys are counted first, then looked up from the highest number down to 1,
                ' so State2 lines are written before State1 lines. Option Compare Text makes these
                ' prefix tests ignore case.
                If tax_ST <> "" Then
                    Dim index As Integer = 0
                    StateCd = ""
                    For Each sCode As String In TaxData
                        If Left(sCode, 5) = "State" Then index += 1
                    Next
                    While index >= 1
                        Dim bFoundCode As Boolean = False
                        For Each sCode As String In TaxData
                            ' The state code is the last two characters of the StateN= entry, and
                            ' if several entries match, the last one wins. For "State1=OH" the
                            ' code is OH.
                            If Left(sCode, 7) = "State" & index & "=" Then
                                StateCd = Right(sCode, 2)
                                bFoundCode = True
                            End If
                        Next
                        If bFoundCode Then
                            '   Okay, got something.  Now I need to find the state wages, EIN and withholding assocaited with this State
                            Dim sStateEIN As String = ""
                            Dim sStateWithheld As String = ""
                            Dim sStateWages As String = ""
                            For Each sCode As String In TaxData
                                ' Each prefix length is the two-letter code plus the suffix: 2 + 6
                                ' for "Wages=", 2 + 4 for "EIN=" and 2 + 9 for "Withheld=". With
                                ' OHWages=1000 the wages are "1000". A missing key leaves an empty
                                ' field.
                                If Left(sCode, 8) = StateCd & "Wages=" Then sStateWages = sCode.Substring(8)
                                If Left(sCode, 6) = StateCd & "EIN=" Then sStateEIN = sCode.Substring(6)
                                If Left(sCode, 11) = StateCd & "Withheld=" Then sStateWithheld = sCode.Substring(11)
                            Next
                            ' Comma runs put values in fixed columns: tax year in column 1, EIN in
                            ' 3 and SSN in 4. The 25 commas after the SSN put the state code in
                            ' column 29 and its EIN in 30. The 54 commas after that put wages in
                            ' 84 and withholding in 85.
                            OutputFile.Write(Year(CDate(sPeriodEnd)) & StrDup(2, Chr(44)))        '   Tax Year
                            OutputFile.Write(EIN & StrDup(1, Chr(44)))                                  '   Employer ID
                            OutputFile.Write(SSN & StrDup(25, Chr(44)))                                 '   Employee SSN
                            OutputFile.Write(StateCd & StrDup(1, Chr(44)))                              '   State Code
                            OutputFile.Write(sStateEIN & StrDup(54, Chr(44)))                         '   State EIN
                            OutputFile.Write(sStateWages & StrDup(1, Chr(44)))                        '   State Wages
                            OutputFile.WriteLine(sStateWithheld & StrDup(1, Chr(44)))                 '   State Withheld
                        End If
                        index -= 1
                    End While
                End If

                tax_LO = IIf(IsDBNull(dr.Item("tax_Local")), "", dr.Item("tax_Local"))
                LocalData = tax_LO.Split("&")
                If tax_LO <> "" Then
                    Dim index As Integer = 0
                    LocalCd = ""
                    For Each sCode As String In LocalData
                        ' Only keys made of "Local" followed by a digit from 1 to 9 are counted.
                        ' Description keys such as Local1Description match too, so index may
                        ' exceed the number of localities; numbers with no LocalN= entry write
                        ' nothing.
                        If Left(sCode, 5) = "Local" AndAlso (sCode.Substring(5, 1) = "1" Or sCode.Substring(5, 1) = "2" Or sCode.Substring(5, 1) = "3" Or sCode.Substring(5, 1) = "4" Or sCode.Substring(5, 1) = "5" Or sCode.Substring(5, 1) = "6" Or sCode.Substring(5, 1) = "7" Or sCode.Substring(5, 1) = "8" Or sCode.Substring(5, 1) = "9") Then index += 1
                    Next
                    While index >= 1
                        Dim bFoundCode As Boolean = False
                        For Each sCode As String In LocalData
                            If Left(sCode, 7) = "Local" & index & "=" Then
                                LocalCd = Right(sCode, 7)
                                bFoundCode = True
                            End If
                        Next
                        If bFoundCode Then
                            '   Okay, got something.  Now I need to find the local wages, EIN, withholding and description
                            Dim sLocalEIN As String = ""
                            Dim sLocalWithheld As String = ""
                            Dim sLocalWages As String = ""
                            Dim sLocalDescription As String = ""
                            Dim sLocalCode As String = ""
                            For Each sCode As String In LocalData
                                ' The local code is whatever follows LocalN=, and its wages and
                                ' withholding come from the entries named code plus "Wages=" or
                                ' "Withheld=". For Local1=AB1&AB1Wages=500, the code is AB1 and
                                ' the wages are "500".
                                If Left(sCode, 7) = "Local" & index & "=" Then sLocalCode = sCode.Substring(7)
                            Next
                            If sLocalCode <> "" Then
                                For Each sCode As String In LocalData
                                    If Left(sCode, Len(sLocalCode) + 6) = sLocalCode & "Wages=" Then sLocalWages = sCode.Substring(Len(sLocalCode) + 6)
                                    If Left(sCode, Len(sLocalCode) + 9) = sLocalCode & "Withheld=" Then sLocalWithheld = sCode.Substring(Len(sLocalCode) + 9)
                                    ' The fixed length 18 is "Local" plus one digit plus
                                    ' "Description=". The description is cleaned by TrimAll, cut
                                    ' to 30 characters and wrapped in double quotes.
                                    If Left(sCode, 18) = "Local" & index & "Description=" Then
                                        sLocalDescription = sCode.Substring(18)
                                        sLocalDescription = Chr(34) & Left(TrimAll(sLocalDescription, " ", vbNullChar), 30) & Chr(34)
                                    End If
                                Next
                                ' Local lines share the first four columns; 84 commas after the
                                ' SSN put the quoted description in column 88, wages in 89 and
                                ' withholding in 90.
                                OutputFile.Write(Year(CDate(sPeriodEnd)) & StrDup(2, Chr(44)))        '   Tax Year
                                OutputFile.Write(EIN & StrDup(1, Chr(44)))                                  '   Employer ID
                                OutputFile.Write(SSN & StrDup(84, Chr(44)))                                 '   Employee SSN
                                OutputFile.Write(sLocalDescription & StrDup(1, Chr(44)))                  '   Local Code
                                OutputFile.Write(sLocalWages & StrDup(1, Chr(44)))                        '   Local Wages
                                OutputFile.WriteLine(sLocalWithheld & StrDup(1, Chr(44)))                 '   Local Withheld
                            End If
                        End If
                        index -= 1
                    End While
                End If

                If DataField <> "" Then
                    Dim DataFieldName As String = ""
                    Dim DataFieldValue As String = ""
                    Dim W2BoxCode As String = ""
                    Dim sDataField As String = ""
                    Dim dt = ds1.Tables(0)
                    For Each boxval As String In BoxData
                        sDataField = boxval
                        For Each dr1 As DataRow In dt.Rows
                            ' Each name=value entry is checked against every lookup row whose data
                            ' type is a prefix of it, so one entry can write several lines when
                            ' prefixes overlap.
                            If dr1("DataType") = Left(sDataField, Len(dr1("DataType"))) Then
                                DataFieldName = dr1("DataType")
                                W2BoxCode = dr1("W2BoxCode")
                                ' The first two characters of the box code are dropped, so a code
                                ' "12AA" writes "AA".
                                W2BoxCode = W2BoxCode.Substring(2)
                                ' The value skips the name and the equals sign: with data type Abc
                                ' and entry Abc=12.50, the value is "12.50".
                                DataFieldValue = sDataField.Substring(Len(DataFieldName) + 1)

                                ' The 58 commas after the SSN put the box code in column 62 and
                                ' the value in 63.
                                OutputFile.Write(Year(CDate(sPeriodEnd)) & StrDup(2, Chr(44)))        '   Tax Year
                                OutputFile.Write(EIN & StrDup(1, Chr(44)))                                  '   Employer ID
                                OutputFile.Write(SSN & StrDup(58, Chr(44)))                                 '   Employee SSN
                                OutputFile.Write(W2BoxCode & StrDup(1, Chr(44)))                              '   W2 Box Code
                                OutputFile.WriteLine(DataFieldValue & StrDup(1, Chr(44)))


                            End If


                        Next
                    Next
                End If

                '   Get the W2 Box 14 Data
                W2EE_W_Box14 = IIf(IsDBNull(dr.Item("W2_Box14")), "", dr.Item("W2_Box14"))
                ' Box 14 works like the state block: codeN= entries are counted, then handled from
                ' the highest N down to 1.
                If W2EE_W_Box14 <> "" Then

                    W2EE_W_Box14_Data = W2EE_W_Box14.Split("&")

                    Dim index As Integer = 0
                    For Each sCode As String In W2EE_W_Box14_Data
                        If Left(sCode, 4) = "code" Then index += 1
                    Next

                    While index > 0
                        Dim bFoundCode As Boolean = False
                        Dim sCode As String = ""
                        Dim sCodeValue As String = ""

                        For Each sCodeField As String In W2EE_W_Box14_Data
                            ' The fixed length 6 covers "code", one digit and "="; the text after
                            ' it names the item whose value is written.
                            If Left(sCodeField, 6) = "code" & index & "=" Then
                                sCode = sCodeField.Substring(6)
                                bFoundCode = True
                            End If
                        Next
                        If bFoundCode = True Then
                            For Each sCodeField As String In W2EE_W_Box14_Data
                                ' The value comes from the entry that starts with that name,
                                ' skipping one more character for the equals sign, and the last
                                ' match wins. For code1=UNION&UNION=120.00 the line gets "UNION"
                                ' and 120.00.
                                If Left(sCodeField, Len(sCode)) = sCode Then sCodeValue = sCodeField.Substring(Len(sCode) + 1)
                            Next

                            OutputFile.Write(Year(CDate(sPeriodEnd)) & StrDup(2, Chr(44)))        '   Tax Year
                            OutputFile.Write(EIN & StrDup(1, Chr(44)))                                  '   Employer ID
                            ' The 64 commas after the SSN put the quoted item name in column 68
                            ' and the value in 69.
                            OutputFile.Write(SSN & StrDup(64, Chr(44)))                                 '   Employee SSN

                            ' The name is cleaned by TrimAll and cut to 30 characters before
                            ' quoting.
                            sCode = Left(TrimAll(sCode, " ", vbNullChar), 30)
                            OutputFile.Write(Chr(34) & sCode & Chr(34) & StrDup(1, Chr(44)))


                            OutputFile.WriteLine(sCodeValue & StrDup(1, Chr(44)))


                        End If


                        index -= 1
                    End While

                End If
            End While

            ' iCompanyCountW2s is ByRef and starts from whatever the caller passed;
            ' ProcessCompanies passes 0.
            _swLog.WriteLine("Created " & iCompanyCountW2s & " W-2s for company " & M3Company.co & " - " & M3Company.name)

            ' The CSV is closed here, before CreateZipFile reads the Output folder.
            OutputFile.Close()
            dr.Close()
            con.Close()
        Catch ex As Exception
            ' Any failure here, including SQL errors, ends the run through ErrorHandler.
            ErrorHandler(ex.ToString, "Create 2nd File")
        End Try

    End Sub
    ''' <summary>
    ''' Zips the entire Output folder into Upload under a name built from GetProviderName and the
    ''' trimmed company code. While the folder's files are locked it retries once a second, for up
    ''' to 120 tries, and returns True only when a zip was written.
    ''' </summary>
    Public Function CreateZipFile(ByVal mCompany As String) As Boolean

        Dim bSucess As Boolean = False

        Try


            Dim ZipFileName As String = Path.Combine(UploadPath, String.Format("{0}-{1}.ZIP", GetProviderName(), Trim(mCompany)))
            Dim iCount As Integer = 0
            Dim bSuccess As Boolean = False
            Dim ExceptionStm As String = ""

            ' The loop ends on success or after the 120th pass, roughly two minutes. Only
            ' IOException messages are kept for the timeout log line; other exceptions are retried
            ' without a record.
            While Not (bSuccess Or iCount = 120)
                Try
                    ' Any zip from an earlier pass is removed first, because CreateFromDirectory
                    ' throws when the target file already exists.
                    If File.Exists(ZipFileName) Then File.Delete(ZipFileName)
                    ZipFile.CreateFromDirectory(OutputPath, ZipFileName)
                    bSuccess = True
                    bSucess = True
                Catch ex As Exception
                    If TypeOf (ex) Is IOException Then
                        ExceptionStm = ex.Message
                    End If
                End Try
                System.Threading.Thread.Sleep(1000)
                iCount += 1
            End While
            If Not bSuccess Then
                _swLog.WriteLine("Process timed out. File was locked by M3: " & ExceptionStm)
            End If

        Catch ex As Exception
            ErrorHandler(ex.ToString, "CreateZipFile")
        End Try

        Return bSucess

    End Function
    ''' <summary>
    ''' Gets a bearer token from Intuit's OAuth endpoint with the client-credentials grant, then
    ''' posts the zip's bytes to the bulk import endpoint with that token. Returns True only when
    ''' both steps succeed; a failed step calls ErrorHandler, which exits the process.
    ''' </summary>
    Public Function UploadFile(ByVal mCo As String) As Boolean

        ' Client id and secret are stored encrypted in settings and decrypted on each call.
        Dim IntuitUser As String = Crypto.Decrypt(My.Settings.IntuitUser)
        Dim IntuitPassword As String = Crypto.Decrypt(My.Settings.IntuitPassword)

        ' Must match the name CreateZipFile built; both derive it from the same setting and
        ' company code.
        Dim sZipFileName As String = String.Format("{0}-{1}.ZIP", GetProviderName(), Trim(mCo))
        Dim ZipFileName As String = Path.Combine(UploadPath, sZipFileName)
        Dim UploadURL As String
        Dim OAuthURL As String

        OAuthURL = ProdOAuthURL
        UploadURL = ProdUploadURL
        If My.Settings.TestMode Then
            OAuthURL = TestOAuthURL
            UploadURL = TestUploadURL
        End If
        ' TestMode swaps only the hosts; paths and query strings are appended the same way in both
        ' modes.
        OAuthURL = OAuthURL & "/oauth2/v1/tokens/bearer"
        UploadURL = UploadURL & String.Format("/v2/tax/store/w2/efw2?providerId={0}&taxYear={1}", My.Settings.CompanyName.Trim, TaxYear)

        Dim sToken As String = ""
        Dim bLoggedIn As Boolean = False
        Dim bFileUploaded As Boolean = False

        Using Cli As New HttpClient

            Try

                ' The TLS setting is process-wide through ServicePointManager.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                '   start with adding header to accept json
                Cli.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                Dim values As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))()
                values.Add(New KeyValuePair(Of String, String)("grant_type", "client_credentials"))
                values.Add(New KeyValuePair(Of String, String)("client_id", IntuitUser))
                values.Add(New KeyValuePair(Of String, String)("client_secret", IntuitPassword))
                Dim content As FormUrlEncodedContent = New FormUrlEncodedContent(values)

                ' .Result blocks until the response arrives. A success response must carry
                ' access_token; otherwise SelectToken returns Nothing and ToString throws into the
                ' Catch.
                Dim rm As HttpResponseMessage = Cli.PostAsync(OAuthURL, content).Result
                If rm.IsSuccessStatusCode Then
                    Dim jsonresult As String = rm.Content.ReadAsStringAsync().Result
                    Dim rss As JObject = JObject.Parse(jsonresult)
                    sToken = rss.SelectToken("access_token").ToString
                    bLoggedIn = True
                Else
                    Dim sError As String = $"Auth failed. Received HTTP {rm.StatusCode}"
                    ErrorHandler(sError, "Intuit Login")
                End If
            Catch ex As Exception
                ErrorHandler(ex.ToString, "Intuit Login")
            End Try
        End Using

        ' The upload runs only with a token, in a fresh client so the login's headers are not
        ' reused.
        If bLoggedIn Then
            Using Cli As New HttpClient
                Try

                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Cli.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    Cli.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("multipart/form-data"))

                    '   put the bearer token in the header
                    Cli.DefaultRequestHeaders.Add("Authorization", String.Format("Bearer {0}", sToken))
                    ' The zip name travels in the Intuit_upload_filename header, and the body is
                    ' the raw zip bytes labelled multipart/form-data.
                    Cli.DefaultRequestHeaders.Add("Intuit_upload_filename", sZipFileName)

                    Dim payload = File.ReadAllBytes(ZipFileName)
                    Dim postBody As ByteArrayContent = New ByteArrayContent(payload)
                    postBody.Headers.ContentType = New MediaTypeWithQualityHeaderValue("multipart/form-data")

                    Dim retMsg As HttpResponseMessage = Cli.PostAsync(UploadURL, postBody).Result
                    If retMsg.IsSuccessStatusCode Then
                        Dim jsonret As String = retMsg.Content.ReadAsStringAsync().Result
                        bFileUploaded = True
                        _swLog.WriteLine("Upload Successful")
                    Else
                        Dim sError As String = $"Upload failed. Received HTTP {retMsg.StatusCode}"
                        _swLog.WriteLine($"Upload failed. Received HTTP {retMsg.StatusCode}")
                        ErrorHandler(sError, "File Upload")
                    End If

                Catch ex As Exception
                    _swLog.WriteLine($"Upload failed. Error: {ex.Message}")
                    ErrorHandler(ex.ToString, "File Upload")
                End Try
            End Using
        End If

        ' True only when login and upload both succeeded.
        Return bLoggedIn And bFileUploaded

    End Function
    ''' <summary>
    ''' With SendLogFile True the body is the provider lines plus the whole log file; otherwise it
    ''' is the provider lines plus Body. Main and ErrorHandler close the log writer before the log
    ''' is read.
    ''' </summary>
    Sub SendEmail(ByVal SendLogFile As Boolean, Optional ByVal Body As String = "", Optional ByVal sEmailSubject As String = "TurboTaxExport")

        Dim sBody As String = "Provider: " & GetProviderName() & vbCrLf & "Provider Id: " & My.Settings.CompanyName

        If SendLogFile Then
            sBody &= vbCrLf & File.ReadAllText(_LogFile)
        Else
            sBody &= vbCrLf & Body
        End If

        ' Server, port, SSL and credentials come from the module fields that Main may have
        ' overridden.
        Dim mailClient As New SmtpClient
        Dim MailMsg As New MailMessage
        Dim MailFromAddress As New MailAddress(sFromEmail)

        With mailClient
            .UseDefaultCredentials = False
            .Credentials = New NetworkCredential(sEmailUserName, sEmailPassword)
            .Port = iEmailPort
            .EnableSsl = bUseSSL
            .Host = sEmailServer
            .DeliveryMethod = SmtpDeliveryMethod.Network
        End With

        MailMsg = New MailMessage

        With MailMsg
            ' The message is sent from and to sToEmail.
            .From = New MailAddress(sToEmail)
            .To.Add(sToEmail)
            .Subject = sEmailSubject
            .IsBodyHtml = False
            .Body = sBody
        End With

        ' A send failure throws to the caller; ErrorHandler catches it.
        mailClient.Send(MailMsg)

    End Sub
    ''' <summary>
    ''' Example: "  New   York  " becomes "New York". Spaces turn into CtrlChar, runs collapse to
    ''' one, the ends are trimmed, and the rest turn back into spaces. Characters already equal to
    ''' CtrlChar in the input are treated like spaces. On any exception the input is returned
    ''' unchanged.
    ''' </summary>
    Public Function TrimAll(ByVal TextIn As String, Optional ByVal TrimChar As String = " ", Optional ByVal CtrlChar As String = vbNullChar) As String

        '   Replaces spaces in text at beginning and end of string and replaces multiple consecuative spaces with single spaces.

        '   This function:
        '       1. Replaces spaces in text.  For this purpose, space is defined by TrimChar and actual spaces are defined by
        '          CtrlChar. Thus a space is represented by T{space} and an actual space is represented by C{space}
        '       2. Converts all consecuative C characters to a single C character
        '       3. Trim all C characters from ends of the string.
        '       4. Replaces all C characters with T{space}, leaving single spaces between printable characters.


        Dim NewString As String

        Try
            '   Replace TrimChar with non-printing characters
            NewString = Replace(TextIn, TrimChar, CtrlChar)

            '   Loop around and replace all pairs of non-printing characters with a single non-printing character
            While InStr(NewString, CtrlChar & CtrlChar) > 0
                ' Replacing pairs repeatedly shrinks any run: four marks become two, then one.
                NewString = NewString.Replace(CtrlChar & CtrlChar, CtrlChar)
            End While

            '   Trim all the non-printing characters at both ends
            NewString = NewString.Trim(CtrlChar)

            '   Change all remaining non-printing characters to spaces
            NewString = NewString.Replace(CtrlChar, TrimChar)
        Catch ex As Exception
            NewString = TextIn
        End Try

        TrimAll = NewString

    End Function
    ''' <summary>
    ''' Reports an error and always ends the process with exit code 99. It closes the log, mails the
    ''' error text, then mails the log. If the close or the first mail fails, the rest of that block
    ''' is skipped; the console line and the exit run in every case.
    ''' </summary>
    Sub ErrorHandler(Optional ByVal ErrorMsg As String = "", Optional ByVal CalledFrom As String = "")
        Try
            Try
                _swLog.Flush()
                _swLog.Close()
                ' The log must be closed before SendEmail(True) reads it back.
                SendEmail(False, "Called From: " & CalledFrom & vbCrLf & "Error Message: " & vbCrLf & ErrorMsg, "**** TURBO TAX ERROR ****")
                SendEmail(True)
            Catch ex As Exception
            End Try
        Finally
            Try
                _swLog.Close()
            Catch ex As Exception
            End Try
            Console.WriteLine("Error: (" & CalledFrom & ") " & ErrorMsg)
            Environment.Exit(99)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the trimmed CompanyName setting to a fixed provider label used in the zip file name,
    ''' the upload filename header and email bodies. An unlisted value keeps the default label, and
    ''' under Option Compare Text the Select Case match ignores case.
    ''' </summary>
    Private Function GetProviderName() As String

        Dim sId As String = My.Settings.CompanyName.Trim
        Dim s As String = "EFW2-PelleNo-Test"

        Select Case sId
            Case "<PROVIDER_ID_1>"
                s = "EFW2-PelleNo-LANVILIN"
            Case "<PROVIDER_ID_2>"
                s = "EFW2-PelleNo-BELTADOR"
            Case "<PROVIDER_ID_3>"
                s = "EFW2-PelleNo-TorleVan"
            Case "<PROVIDER_ID_4>"
                s = "EFW2-PelleNo-Miberia"
            Case "<PROVIDER_ID_5>"
                s = "EFW2-PelleNo-JalneLix"
            Case "<PROVIDER_ID_6>"
                s = "EFW2-PelleNo-NorvaVia"
            Case "<PROVIDER_ID_7>"
                s = "EFW2-PelleNo-ZensaBex"
            Case "<PROVIDER_ID_8>"
                s = "EFW2-PelleNo-ObtaRo"
        End Select

        Return s

    End Function

End Module
End Namespace
