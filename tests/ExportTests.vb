' Tests of the export program's jobs against the stand-ins that stubs/start runs (.run/env).
' They share the M3 database, so they run one at a time; each starts from the sample data.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports MILLCOMPANYLib
Imports TurboTaxExport
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExportTests
    Shared ReadOnly RunFolder As String = Environment.GetEnvironmentVariable("STUBS_RUN")
    Shared ReadOnly UploadService As String = "http://127.0.0.1:" & Environment.GetEnvironmentVariable("UPLOAD_PORT")
    Shared ReadOnly PeriodEnd As Date = If(Date.Now.Month = 12, New Date(Date.Now.Year, 12, 31), New Date(Date.Now.Year - 1, 12, 31))
    ReadOnly M3 As M3Interface

    Public Sub New()
        Psql("-f", Path.Combine(RunFolder, "../stubs/SqlServer/m3.sql"), "-f", Path.Combine(RunFolder, "../stubs/SqlServer/sample.sql"))
        Dim server As String = "localhost," & Environment.GetEnvironmentVariable("TDS_PORT")
        Dim settings As Global.My.MySettings = Global.My.MySettings.Default
        settings("M3DSN") = "Data Source=" & server & ";Initial Catalog=M3;Integrated Security=SSPI"
        settings("M3SQLServer") = server
        settings("M3UserName") = Protect("m3user")
        settings("M3Password") = Protect("m3password")
        settings("IntuitUser") = Protect("m3-client")
        settings("IntuitPassword") = Protect("m3-secret")
        settings("TestMode") = True
        settings("TestOAuthURL") = UploadService
        settings("TestUploadURL") = UploadService
        settings("RootPath") = Path.Combine(RunFolder, "tests")
        Directory.CreateDirectory(Path.Combine(RunFolder, "tests", "Output"))
        SetMainField("_swLog", New StreamWriter(New MemoryStream))
        M3 = New M3Interface(PeriodEnd.ToString("MM/dd/yyyy"))
    End Sub

    Shared Function Protect(ByVal value As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser))
    End Function

    Shared Sub SetMainField(ByVal name As String, ByVal value As Object)
        GetType(Main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>Runs a program to its end and gives its exit code and what it printed.</summary>
    Shared Function RunProcess(ByVal program As String, ByVal args As String(), Optional ByVal env As String() = Nothing) As Tuple(Of Integer, String)
        Dim start As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        For Each pair As String In If(env, {})
            start.EnvironmentVariables(pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next
        Using p As Process = Process.Start(start)
            Dim output As String = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, output)
        End Using
    End Function

    Shared Function Psql(ParamArray args() As String) As String
        Dim result = RunProcess("psql", {Environment.GetEnvironmentVariable("M3PG"), "-qtA", "-v", "ON_ERROR_STOP=1"}.Concat(args).ToArray)
        Assert.Equal(0, result.Item1)
        Return result.Item2.Trim
    End Function

    ''' <summary>The README's start command, run as a user runs it, from empty export and upload folders.</summary>
    Shared Function Export(ParamArray env() As String) As Tuple(Of Integer, String)
        For Each folder As String In {"export", "uploads"}
            If Directory.Exists(Path.Combine(RunFolder, folder)) Then Directory.Delete(Path.Combine(RunFolder, folder), True)
        Next
        Directory.CreateDirectory(Path.Combine(RunFolder, "uploads"))
        Return RunProcess("bash", {Path.Combine(RunFolder, "../run")}, env)
    End Function

    Shared Function Mails() As String()
        Return Directory.GetFiles(Path.Combine(RunFolder, "mail", "new"))
    End Function

    Shared Function ExportLog() As String
        Return File.ReadAllText(Directory.GetFiles(Path.Combine(RunFolder, "export", "Log")).Single)
    End Function

    Function Company(ByVal co As String) As Company
        Return M3.GetCompanies.First(Function(c) c.co = co)
    End Function

    <Fact>
    Sub GetCompaniesPicksDueParentsOnly()
        ' CO101 is a child and CO300 was calculated before its options date; CO400's service ended
        ' yesterday and CO500's options date is tomorrow.
        Psql("-c", "INSERT INTO CInfo VALUES ('CO400', 'CO400', 'Ended', '4'), ('CO500', 'CO500', 'Future', '5');" &
             "INSERT INTO CService VALUES ('CO400', 'W2Export', now() - interval '1 year', now() - interval '1 day', NULL)," &
             " ('CO500', 'W2Export', now() - interval '1 year', now() + interval '1 year', (now() + interval '1 day')::text);" &
             "INSERT INTO STaxFormProcess (co, periodEnd, taxForm, calculationDate) SELECT c.co, periodEnd, 'W2', now() FROM STaxFormProcess, (VALUES ('CO400'), ('CO500')) c(co) WHERE STaxFormProcess.co = 'CO100'")
        Assert.Equal({"CO100", "CO200"}, M3.GetCompanies.Select(Function(c) c.co).OrderBy(Function(co) co))
    End Sub

    <Fact>
    Sub GetTPCodeTakesTheFirstCompleteRecord()
        Psql("-c", "DELETE FROM STaxPrepInfo; INSERT INTO STaxPrepInfo VALUES" &
             " ('TP0', '1', 'A', 'B', 'C', 'NY', '1', 'D', ' ', 'R'), ('TP1', '1', 'A', 'B', 'C', 'NY', '1', 'D', '5', 'R'), ('TP2', '1', 'A', 'B', 'C', 'NY', '1', 'D', '5', 'R')")
        Assert.Equal("TP1", M3.GetTPCode)
        Psql("-c", "DELETE FROM STaxPrepInfo WHERE taxPrepCode <> 'TP0'")
        Assert.Equal("No-Good-TPCode-Found", M3.GetTPCode)
    End Sub

    <Fact>
    Sub GetTaxSpecIDFindsTheW2MMREFSpec()
        Assert.Equal("SPEC-W2-1", M3.GetTaxSpecID("CO100"))
    End Sub

    <Fact>
    Sub CreateNewJobReportsDoneAndError()
        Dim output As String = Path.Combine(RunFolder, "tests", "Output", "mmref.txt")
        Dim props As String = "filename=" & output & "&specid={0}&MMRefPreparer=TP01&TransmittalReport=" & output & ".trm&MMRefYearEnd=" & PeriodEnd.ToString("MM/dd/yyyy")
        Dim results As String = "", progress As String = ""
        Assert.True(M3.CreateNewJob("CO100", String.Format(props, "SPEC-W2-1"), results, progress))
        Assert.Contains("RW11111111150000.00", File.ReadAllText(output))
        Assert.False(M3.CreateNewJob("CO100", String.Format(props, "NO-SPEC"), results, progress))
        Assert.Contains("NO-SPEC", results)
        Assert.Contains("SpecRunner CO100", progress)
    End Sub

    <Fact>
    Sub UpdateSTaxFormProcessSavesTheGivenValues()
        ' Options that are no date count as never exported, as in GetCompanies.
        Psql("-c", "UPDATE CService SET options = 'none' WHERE co = 'CO100'")
        Dim process As MILLSYSTEMLib.STaxFormProcess = M3.GetTaxFormProcess(Company("CO100"))
        Assert.True(M3.UpdateSTaxFormProcess(process.guidColumn, "restored", New Date(2020, 5, 6, 7, 8, 9)))
        Assert.Equal("restored|2020-05-06 07:08:09", Psql("-c", "SELECT dataField || '|' || calculationDate FROM STaxFormProcess WHERE guidColumn = '" & process.guidColumn & "'"))
    End Sub

    <Fact>
    Sub DecryptGivesTheProtectedValue()
        Assert.Equal("pa$$ wörd", Crypto.Decrypt(Protect("pa$$ wörd")))
    End Sub

    <Fact>
    Sub CreateStateFileWritesTheParentAndChildLines()
        ' The child's W-2 was calculated after the parent's cutoff; the sample's local string ends in a separator.
        Psql("-c", "UPDATE CTaxForm SET calculationDate = calculationDate + interval '20 minutes' WHERE co = 'CO101'")
        Dim parent As Company = Company("CO100")
        Dim counter As Integer = 0
        Main.CreateStateFile(parent, M3.GetTaxFormProcess(parent).calculationDate.AddMinutes(-30), counter)
        Dim row = Function(ein As String, ssn As String, gap As Integer, rest As String) PeriodEnd.Year & ",," & ein & "," & ssn & StrDup(gap, ","c) & rest
        Assert.Equal(3, counter)
        Assert.Equal({
            row("11-1111111", "111111111", 25, "NY," & "123456789" & StrDup(54, ","c) & "50000.00,2500.00,"),
            row("11-1111111", "111111111", 84, """New York City"",50000.00,1000.00,"),
            row("11-1111111", "111111111", 58, "D,2500.00,"),
            row("11-1111111", "111111111", 58, "DD,6000.00,"),
            row("11-1111111", "111111111", 64, """SDI"",123.45,"),
            row("11-1111111", "222222222", 25, "NJ," & "987654321" & StrDup(54, ","c) & "30000.00,900.00,"),
            row("11-1111112", "333333333", 25, "NY," & "123456789" & StrDup(54, ","c) & "20000.00,800.00,"),
            row("11-1111112", "333333333", 58, "D,1000.00,")},
            File.ReadAllLines(Path.Combine(RunFolder, "tests", "Output", "CO100_IntuitW2.csv")))
    End Sub

    <Fact>
    Sub UpdateCompanyServiceMarksTheActiveService()
        Dim inactive As Company = Company("CO200")
        Assert.True(M3.UpdateCompanyService(Company("CO100"), "12/01/2026 08:00:00"))
        Assert.Equal("12/01/2026 08:00:00", Psql("-c", "SELECT options FROM CService WHERE co = 'CO100'"))
        Psql("-c", "UPDATE CService SET endDate = now() - interval '1 day' WHERE co = 'CO200'")
        Assert.False(M3.UpdateCompanyService(inactive, "12/01/2026 08:00:00"))
    End Sub

    <Fact>
    Sub UploadFileSendsTheZip()
        Dim folder As String = Path.Combine(RunFolder, "tests", "Upload")
        Directory.CreateDirectory(folder)
        SetMainField("UploadPath", folder)
        Dim zip As Byte() = Guid.NewGuid.ToByteArray
        File.WriteAllBytes(Path.Combine(folder, "EFW2-PelleNo-Test-CO100.ZIP"), zip)
        Assert.True(Main.UploadFile("CO100"))
        Assert.Equal(zip, File.ReadAllBytes(Path.Combine(RunFolder, "uploads", "EFW2-PelleNo-Test-CO100.ZIP")))
    End Sub

    <Fact>
    Sub ExportRunsEndToEnd()
        Dim started As Date = Date.Now.AddSeconds(-1)
        Dim mailsBefore As String() = Mails()
        Dim result = Export()
        Assert.Equal(0, result.Item1)
        Dim log As String = ExportLog()
        Assert.Contains("List Eligible Companies" & vbLf & "  Company: CO100 - Parent One" & vbLf & "  Company: CO200 - Parent Two" & vbLf & "*****", log)
        Assert.Contains("Created files for 3 W2s" & vbLf & "Process complete", log)
        Dim upload As String = Directory.GetFiles(Path.Combine(RunFolder, "uploads")).Single
        Assert.Equal("EFW2-PelleNo-Test-CO100.ZIP", Path.GetFileName(upload))
        Using zip As ZipArchive = ZipFile.OpenRead(upload)
            Assert.Equal({"CO100_IntuitW2.csv", "W2_Co_CO100_EIN_11-1111111.TXT"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using
        ' CO200 has no W-2 lines: it is marked without an upload, with the same run start.
        Dim options As String() = Psql("-c", "SELECT options FROM CService WHERE co IN ('CO100', 'CO200')").Split(CChar(vbLf))
        Assert.Equal(options(0), options(1))
        Assert.InRange(CDate(options(0)), started, Date.Now)
        Dim mail As String = File.ReadAllText(Mails.Except(mailsBefore).Single)
        Assert.Contains("Provider: EFW2-PelleNo-Test" & vbLf & "Provider Id: M3TEST" & vbLf & log, mail.Replace(vbCr, ""))
    End Sub

    <Fact>
    Sub ExportLeavesCompaniesPastMaxProcessTime()
        Dim result = Export("MAX_PROCESS_TIME=-1")
        Assert.Equal(0, result.Item1)
        Assert.DoesNotContain("Running MMREF job", ExportLog)
        Assert.Empty(Directory.GetFiles(Path.Combine(RunFolder, "uploads")))
    End Sub

    <Fact>
    Sub RefusedLoginEndsInTheErrorHandler()
        Dim mailsBefore As String() = Mails()
        Dim result = Export("UPLOAD_SECRET=wrong")
        Assert.Equal(99, result.Item1)
        Assert.Contains("Error: (Intuit Login) Auth failed. Received HTTP Unauthorized", result.Item2)
        Dim newMails As String() = Mails.Except(mailsBefore).Select(Function(f) File.ReadAllText(f)).ToArray
        Assert.Equal(2, newMails.Length)
        Assert.Contains(newMails, Function(m) m.Contains("Subject: **** TURBO TAX ERROR ****") And m.Contains("Called From: Intuit Login"))
        Assert.Contains(newMails, Function(m) m.Contains("Subject: TurboTaxExport") And m.Contains("Uploading Zip File..."))
    End Sub
End Class
