Imports System.Xml

''' <summary>
''' A copy of the product folder (bin/CASTester) in a temporary folder, with the demo licence
''' installed by the product's own demo installer (internalinstall), as a user installs it.
''' </summary>
Public Class TesterFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder, named with a 32-hex-digit GUID. xUnit builds one fixture
    ''' for the whole TesterTests class and disposes it after the last test, so every test shares
    ''' this one installed copy and its demo licence.
    ''' </summary>
    Public ReadOnly ProductFolder As String = Path.Combine(Path.GetTempPath(), "castester-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly RepoRoot As String

    Public Sub New()
        ' Starts at the folder of the test assembly, turning its CodeBase URI into a local path.
        ' It then climbs one parent at a time until a folder holds CASTester.slnx, which marks the
        ' repository root that the examples and bin/CASTester paths are relative to.
        RepoRoot = Path.GetDirectoryName(New Uri(GetType(TesterFixture).Assembly.CodeBase).LocalPath)
        While Not File.Exists(Path.Combine(RepoRoot, "CASTester.slnx"))
            RepoRoot = Path.GetDirectoryName(RepoRoot)
        End While
        Directory.CreateDirectory(ProductFolder)
        ' Copies every file except .dlsc files. The licence file then comes only from the
        ' installer run below, which the check after it confirms by looking for CasTester10.dlsc.
        For Each f As String In Directory.GetFiles(Path.Combine(RepoRoot, "bin/CASTester"))
            If Not f.EndsWith(".dlsc") Then File.Copy(f, Path.Combine(ProductFolder, Path.GetFileName(f)))
        Next
        ' The installer runs through the same Run helper as the tester. Its output goes into the
        ' exception message, so a failed install shows why before any test starts.
        Dim result As TesterTests.RunResult = TesterTests.Run(Path.Combine(ProductFolder, "CASTesterDemoInstaller.exe"), "internalinstall")
        If result.ExitCode <> 0 OrElse Not File.Exists(Path.Combine(ProductFolder, "CasTester10.dlsc")) Then
            Throw New InvalidOperationException("demo licence not installed: " & result.Output)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the copied product folder and everything the installer put in it, recursively.
        Directory.Delete(ProductFolder, True)
    End Sub
End Class

''' <summary>
''' The tester (004, Ralnorix.CASTester11.exe) run as a process the way users run it, behind the
''' demo licence.
''' </summary>
Public Class TesterTests
    Implements IClassFixture(Of TesterFixture)

    ''' <summary>
    ''' The shared installed copy that RunTester launches from, so every run sees the demo licence.
    ''' </summary>
    Private ReadOnly m_Fixture As TesterFixture

    ''' <summary>
    ''' Holds the exit code and both captured streams of one process run. Tests check ErrorOutput
    ''' for error messages and pass it as the failure text when they expect exit code 0.
    ''' </summary>
    Public Structure RunResult
        Public ExitCode As Integer
        Public Output As String
        Public ErrorOutput As String
    End Structure

    Public Sub New(ByVal fixture As TesterFixture)
        m_Fixture = fixture
    End Sub

    ''' <summary>
    ''' Friend and Shared so the fixture can run the installer before any TesterTests instance
    ''' exists. It launches the executable under mono, with its path in double quotes so spaces
    ''' survive, and appends args unchanged.
    ''' </summary>
    Friend Shared Function Run(ByVal exe As String, ByVal args As String) As RunResult
        Dim info As New ProcessStartInfo("mono", Chr(34) & exe & Chr(34) & " " & args)
        Dim result As RunResult
        info.UseShellExecute = False
        ' Its own temporary folder: the compiled script's castst0.dll is not shared with other runs.
        info.EnvironmentVariables("TMPDIR") = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "castester-tmp-" & Guid.NewGuid().ToString("N"))).FullName
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            ' Standard error is read asynchronously while standard output is read to its end. If
            ' both were read one after the other, the process could block on a full error pipe and
            ' the first read would never finish.
            Dim errorText As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            result.Output = p.StandardOutput.ReadToEnd()
            result.ErrorOutput = errorText.Result
            ' Both streams have already reached their end here. WaitForExit makes sure ExitCode is
            ' available before it is read.
            p.WaitForExit()
            result.ExitCode = p.ExitCode
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs the tester from the fixture's installed folder, so the demo licence applies. The
    ''' licence tests call Run directly with a separate folder instead.
    ''' </summary>
    Private Function RunTester(ByVal args As String) As RunResult
        Return Run(Path.Combine(m_Fixture.ProductFolder, "Ralnorix.CASTester11.exe"), args)
    End Function

    ''' <summary>A fresh folder holding a copy of the built assembly (from the tests' output).</summary>
    Private Shared Function CopyAssembly(ByVal fileName As String) As String
        ' Each call makes a new folder. The tester writes its CasReport001 files beside the
        ' assembly under test, so reports from different tests never overwrite each other.
        Dim work As String = Path.Combine(Path.GetTempPath(), "castester-work-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName), Path.Combine(work, fileName))
        Return Path.Combine(work, fileName)
    End Function

    Private Shared Function LoadReport(ByVal assembly As String) As XmlDocument
        Dim report As New XmlDocument
        ' Reads the XML report from the folder of the tested assembly, where the tester writes it.
        report.Load(Path.Combine(Path.GetDirectoryName(assembly), "CasReport001.xml"))
        Return report
    End Function

    ''' <summary>
    ''' Wraps text in double quotes for a command line. Quotes inside text are not escaped.
    ''' </summary>
    Private Shared Function Q(ByVal text As String) As String
        Return Chr(34) & text & Chr(34)
    End Function

    Private Const WindowsScript As String = "' CommandLine" & vbLf & "' /r:System.Windows.Forms.dll" & vbLf & _
        "Public Class TestScript" & vbLf & _
        "  Public DenyPermissions As New System.Collections.Hashtable" & vbLf & _
        "  Public Sub New(ByVal u As Ralnorix.CASTester.ICASUtility)" & vbLf & _
        "    DenyPermissions.Add(""Registry"", New System.Security.Permissions.RegistryPermission(System.Security.Permissions.PermissionState.Unrestricted))" & vbLf & _
        "  End Sub" & vbLf & _
        "  Public Sub Test(ByVal a As System.Reflection.Assembly, ByVal u As Ralnorix.CASTester.ICASUtility)" & vbLf & _
        "    For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms" & vbLf & _
        "      u.AddProgressNoteToReport(""Open window: "" & f.Text)" & vbLf & _
        "    Next" & vbLf & _
        "  End Sub" & vbLf & _
        "End Class" & vbLf

    ''' <summary>A VB script: two denied permissions and one permission set.</summary>
    Private Const SampleDllScript As String = "Imports System.Security" & vbLf & "Imports System.Security.Permissions" & vbLf & _
        "Public Class TestScript" & vbLf & _
        "  Public DenyPermissions As New System.Collections.Hashtable" & vbLf & _
        "  Public ApplyPermissionSets As New System.Collections.Hashtable" & vbLf & _
        "  Public Sub New(ByVal u As Ralnorix.CASTester.ICASUtility)" & vbLf & _
        "    DenyPermissions.Add(""FileIO"", New FileIOPermission(PermissionState.Unrestricted))" & vbLf & _
        "    DenyPermissions.Add(""Environment"", New EnvironmentPermission(PermissionState.Unrestricted))" & vbLf & _
        "    ApplyPermissionSets.Add(""Empty set"", New PermissionSet(PermissionState.None))" & vbLf & _
        "  End Sub" & vbLf & _
        "  Public Sub Test(ByVal a As System.Reflection.Assembly, ByVal u As Ralnorix.CASTester.ICASUtility)" & vbLf & _
        "    u.AddProgressNoteToReport(""Shared value: "" & a.GetType(""SampleDLL.SampleDLLClass"").GetMethod(""PubSharedRetInt"").Invoke(Nothing, Nothing).ToString)" & vbLf & _
        "  End Sub" & vbLf & _
        "End Class" & vbLf

    ''' <summary>
    ''' The C# case uses the repository's example script. The VB case writes SampleDllScript beside
    ''' the copied DLL. The VB script's two denied permissions plus one permission set give 3 tests.
    ''' Each test must appear as a Test node with a SecuritySetting and as one passed summary line.
    ''' </summary>
    <Theory>
    <InlineData("cs", 4)>
    <InlineData("vb", 3)>
    Public Sub ScriptAgainstSampleDllWritesReportBesideIt(ByVal language As String, ByVal tests As Integer)
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        Dim script As String = Path.Combine(m_Fixture.RepoRoot, "examples/SampleDLL.cs")
        If language = "vb" Then
            script = Path.Combine(Path.GetDirectoryName(dll), "sample.vb")
            File.WriteAllText(script, SampleDllScript)
        End If
        Dim result As RunResult = RunTester(Q(script) & " /AF " & Q(dll))

        Assert.True(result.ExitCode = 0, result.ErrorOutput)
        ' The tester's standard output ends with the path of the report it wrote.
        Assert.EndsWith("CasReport001.xml", result.Output.Trim())
        Dim report As XmlDocument = LoadReport(dll)
        Assert.Equal(tests, report.SelectNodes("/Tests/Test").Count)
        Assert.Equal(tests, report.SelectNodes("/Tests/Test/SecuritySetting").Count)
        Assert.Equal(tests, report.SelectNodes("/Tests/TestSummary/TestSummaryLine").Count)
        Assert.Equal(tests, report.SelectNodes("/Tests/TestSummary/TestSummaryLine[Result='Passed']").Count)
        ' The demo licence: days left in the report and in its HTML.
        Assert.Equal("30", report.SelectSingleNode("/Tests/DemoRemaining").InnerText)
        ' The demo count must also appear in the HTML report written beside the XML one.
        Assert.Contains("30 days remaining", File.ReadAllText(Path.Combine(Path.GetDirectoryName(dll), "CasReport001.htm")))
    End Sub

    <Fact>
    Public Sub SingleTestRunsOnlyThatTest()
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        ' /TE=FileIO selects a single entry of the script by its key. Only that test runs, so the
        ' report holds exactly one Test node carrying the FileIOPermission setting.
        Dim result As RunResult = RunTester(Q(Path.Combine(m_Fixture.RepoRoot, "examples/SampleDLL.cs")) & " /AF " & Q(dll) & " /TE=FileIO")

        Assert.True(result.ExitCode = 0, result.ErrorOutput)
        Dim tests As XmlNodeList = LoadReport(dll).SelectNodes("/Tests/Test")
        Assert.Equal(1, tests.Count)
        Assert.Equal("SampleDLL without file access", tests(0).Attributes("Description").Value)
        Assert.Equal("FileIOPermission", tests(0).SelectSingleNode("SecuritySetting/Permission/@Type").Value)
    End Sub

    <Fact>
    Public Sub ClassModeRunsControlLibraryMethodOnFormThread()
        Dim dll As String = CopyAssembly("ControlSampleAfter.dll")
        ' /CL gives a method as namespace, class and method in place of a script, and /TE narrows
        ' the run to the UIPermission test. The expected "click" on standard output shows the
        ' method reached the control.
        Dim result As RunResult = RunTester("/CL=ControlSample_After.ControlSample_After.Test /AF " & Q(dll) & " /TE=UIPermission")

        Assert.True(result.ExitCode = 0, result.ErrorOutput)
        ' The control's click handler writes "click".
        Assert.Contains("click", result.Output)
        Dim report As XmlDocument = LoadReport(dll)
        Assert.Equal("Denies windows and the clipboard (UIPermission).", report.SelectSingleNode("/Tests/Test/@Description").Value)
        Assert.Equal("Passed", report.SelectSingleNode("/Tests/TestSummary/TestSummaryLine/Result").InnerText)
    End Sub

    <Fact>
    Public Sub ExecutableRunsItsEntryPoint()
        ' The tested file is an executable. The script finds a form titled "Interest Calculator"
        ' among the open windows, which shows the tester ran the program's entry point before
        ' calling Test.
        Dim exe As String = CopyAssembly("InterestAppAfter.exe")
        Dim script As String = Path.Combine(Path.GetDirectoryName(exe), "windows.vb")
        File.WriteAllText(script, WindowsScript)
        Dim result As RunResult = RunTester(Q(script) & " /AF " & Q(exe))

        Assert.True(result.ExitCode = 0, result.ErrorOutput)
        Assert.Equal("Open window: Interest Calculator", LoadReport(exe).SelectSingleNode("/Tests/Test/ProgressNote").InnerText)
    End Sub

    <Fact>
    Public Sub TestOverItsTimeIsStoppedAndNoted()
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        Dim script As String = Path.Combine(Path.GetDirectoryName(dll), "slow.vb")
        ' Puts a 2500 ms sleep in front of the progress note in Test. With the 1 s limit set
        ' below, the test is stopped before its own note is added, so the only note is the timeout
        ' message. /TE=FileIO keeps this to one test.
        File.WriteAllText(script, SampleDllScript.Replace("    u.AddProgressNoteToReport", "    System.Threading.Thread.Sleep(2500) : u.AddProgressNoteToReport"))
        ' /ST=0 /TT=0: the watchdog allows 1 s.
        Dim result As RunResult = RunTester(Q(script) & " /AF " & Q(dll) & " /ST=0 /TT=0 /TE=FileIO")

        Assert.True(result.ExitCode = 0, result.ErrorOutput)
        Assert.Equal("The test did not finish within the allowed time and was stopped.", LoadReport(dll).SelectSingleNode("/Tests/Test/ProgressNote").InnerText)
    End Sub

    <Fact>
    Public Sub CompileErrorIsReportedWithItsSourceLine()
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        Dim script As String = Path.Combine(Path.GetDirectoryName(dll), "broken.vb")
        File.WriteAllText(script, WindowsScript.Replace("u.AddProgressNoteToReport", "u.NoSuchMember"))
        Dim result As RunResult = RunTester(Q(script) & " /AF " & Q(dll))

        Assert.Equal(1, result.ExitCode)
        Assert.Contains("broken.vb(10)", result.ErrorOutput)
        Assert.Contains("u.NoSuchMember(""Open window: "" & f.Text)", result.ErrorOutput)
        Assert.Contains("could not be compiled", result.ErrorOutput)
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(dll), "CasReport001.xml")))
    End Sub

    ''' <summary>
    ''' {dll}, {dir} and {script} are replaced in the arguments before the run, and {dir} in the
    ''' message too. The script path always comes first, so the "{script}" case passes a second
    ''' script path, and "" leaves only the script with no /AF. StartsWith lets the message go on
    ''' after the checked text.
    ''' </summary>
    <Theory>
    <InlineData("/AF {dir}/missing.dll", "The assembly to test was not found: {dir}/missing.dll")>
    <InlineData("/AF {dll} /TT=abc", "Invalid timeout value: /TT=abc")>
    <InlineData("/AF {dll} /ST=-1", "Invalid timeout value: /ST=-1")>
    <InlineData("/AF {dll} /TE=Nothing", "The test Nothing is not in the test script")>
    <InlineData("/AF {dll} /XY=1", "Invalid command line parameter: /XY=1")>
    <InlineData("/AF {dll} {script}", "Invalid command line parameter: ")>
    <InlineData("/AF", "Invalid command line parameter: /AF")>
    <InlineData("", "No assembly to test was given")>
    Public Sub CommandLineErrorsGiveTheirMessage(ByVal args As String, ByVal message As String)
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        Dim dir As String = Path.GetDirectoryName(dll)
        Dim script As String = Path.Combine(m_Fixture.RepoRoot, "examples/SampleDLL.cs")
        Dim result As RunResult = RunTester(Q(script) & " " & args.Replace("{dll}", dll).Replace("{dir}", dir).Replace("{script}", script))

        Assert.Equal(1, result.ExitCode)
        Assert.StartsWith(message.Replace("{dir}", dir), result.ErrorOutput)
        Assert.False(File.Exists(Path.Combine(dir, "CasReport001.xml")))
    End Sub

    <Fact>
    Public Sub NoScriptAndNoClassIsAnError()
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        ' Only /AF is given: neither a script path nor a /CL method.
        Dim result As RunResult = RunTester("/AF " & Q(dll))

        Assert.Equal(1, result.ExitCode)
        Assert.StartsWith("No test script was given", result.ErrorOutput)
    End Sub

    <Fact>
    Public Sub InterruptStopsTheRunAfterTheCurrentTest()
        Dim dll As String = CopyAssembly("ControlSampleAfter.dll")
        ' Starts the process directly instead of through Run, because the test needs its id and
        ' its live output while it is still running.
        Dim info As New ProcessStartInfo("mono", Q(Path.Combine(m_Fixture.ProductFolder, "Ralnorix.CASTester11.exe")) & " /CL=ControlSample_After.ControlSample_After.Test /AF " & Q(dll))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' Ctrl+C (SIGINT here) once the first test has called the control.
            Assert.Equal("click", p.StandardOutput.ReadLine())
            ' Sends SIGINT through the kill command and waits for that command, not for the
            ' tester.
            Process.Start("kill", "-INT " & p.Id.ToString).WaitForExit()
            ' Drains the rest of standard output so the tester cannot block on a full pipe while
            ' this test waits for it to exit.
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim report As XmlDocument = LoadReport(dll)
        ' How many tests finish before the interrupt depends on timing. Any count from 1 to 10 is
        ' accepted, but the last Test must carry the abort note.
        Assert.InRange(report.SelectNodes("/Tests/Test").Count, 1, 10)
        Assert.Equal("The run was aborted; the remaining tests were not run.", report.SelectSingleNode("/Tests/Test[last()]/ProgressNote").InnerText)
    End Sub

    <Fact>
    Public Sub AbortButtonStopsTheRunAndClosesTheForm()
        ' Runs in the test process itself: it shows the abort form, then polls up to 100 times at
        ' 100 ms, about 10 s, for it to appear.
        Ralnorix.CASTester.AbortFormClass.ShowIt()
        Dim abortForm As Form = Nothing
        For i As Integer = 1 To 100
            If Application.OpenForms("AbortForm") IsNot Nothing Then abortForm = Application.OpenForms("AbortForm") : Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim button As Button = CType(abortForm.Controls.Find("btnAbort", False)(0), Button)
        ' Invoke runs the click on the thread that owns the form. The 500 ms pause after it gives
        ' the handler time to set the flag and close the form.
        abortForm.Invoke(New MethodInvoker(AddressOf button.PerformClick))
        Threading.Thread.Sleep(500)

        ' StopRequested is a non-public shared field, so it is read through reflection on the same
        ' assembly.
        Assert.True(CBool(GetType(Ralnorix.CASTester.AbortForm).Assembly.GetType("Ralnorix.CASTester.SecurityTestingModule").GetField("StopRequested", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)))
        Assert.Null(Application.OpenForms("AbortForm"))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub NoValidLicenceStopsIt(ByVal corrupt As Boolean)
        ' Copies only the tester, Ralnorix.MachineLicense.dll and the licence to a separate
        ' folder, so the fixture's installed licence is never altered. corrupt=False deletes the
        ' licence. corrupt=True keeps the file but changes the product name inside it.
        Dim dll As String = CopyAssembly("SampleDLL.dll")
        Dim folder As String = Path.Combine(Path.GetDirectoryName(dll), "product")
        Directory.CreateDirectory(folder)
        For Each name As String In New String() {"Ralnorix.CASTester11.exe", "Ralnorix.MachineLicense.dll", "CasTester10.dlsc"}
            File.Copy(Path.Combine(m_Fixture.ProductFolder, name), Path.Combine(folder, name))
        Next
        If corrupt Then
            File.WriteAllText(Path.Combine(folder, "CasTester10.dlsc"), File.ReadAllText(Path.Combine(folder, "CasTester10.dlsc")).Replace("<Name>CasTester10</Name>", "<Name>OtherProduct</Name>"))
        Else
            File.Delete(Path.Combine(folder, "CasTester10.dlsc"))
        End If
        Dim result As RunResult = Run(Path.Combine(folder, "Ralnorix.CASTester11.exe"), Q(Path.Combine(m_Fixture.RepoRoot, "examples/SampleDLL.cs")) & " /AF " & Q(dll))

        ' A licence failure gives exit code 2, unlike the code 1 of command-line and compile
        ' errors, and no report is written.
        Assert.Equal(2, result.ExitCode)
        Assert.StartsWith("CAS/Tester license error", result.ErrorOutput)
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(dll), "CasReport001.xml")))
    End Sub

End Class
