Imports CASTesterUI

''' <summary>
''' The CAS/Tester Launcher window (003), driven through its own controls: the Run button's handler
''' and the settings file written on close and read at start.
''' </summary>
<Collection("CASTesterLauncher")> _
Public Class LauncherTests

    ''' <summary>
    ''' Built from CodeBase, which names the build output folder rather than xunit's shadow copy;
    ''' the installer, SampleDLL.dll, the settings and the licence are all looked for here.
    ''' </summary>
    Private Shared ReadOnly LauncherFolder As String = Path.GetDirectoryName(New Uri(GetType(CASTesterLauncher).Assembly.CodeBase).LocalPath)
    ''' <summary>
    ''' The launcher's settings file, written when a launcher closes and read when one opens;
    ''' SettingsSurviveARestart writes it by hand.
    ''' </summary>
    Private Shared ReadOnly ConfigFile As String = Path.Combine(LauncherFolder, "castesterlauncher11.xml")
    ''' <summary>
    ''' Where the demo installer, run in LauncherFolder, writes the licence certificate.
    ''' </summary>
    Private Shared ReadOnly Licence As String = Path.Combine(LauncherFolder, "CasTester10.dlsc")
    'where the launcher's licence check looks: beside the loaded assembly (xunit's shadow copy)
    Private Shared ReadOnly LoadedLicence As String = Path.Combine(Path.GetDirectoryName(GetType(CASTesterLauncher).Assembly.Location), "CasTester10.dlsc")

    Private Shared Function RepoRoot() As String
        ' Walks up parent folders to the one holding CASTester.slnx; at the file system root
        ' GetDirectoryName gives Nothing and Path.Combine then throws, so the tests need to run
        ' inside the repository tree.
        Dim folder As String = LauncherFolder
        While Not File.Exists(Path.Combine(folder, "CASTester.slnx"))
            folder = Path.GetDirectoryName(folder)
        End While
        Return folder
    End Function

    ''' <summary>
    ''' Installs the product's demo licence beside the launcher as a user does: the demo installer
    ''' run there with internalinstall.
    ''' </summary>
    Private Shared Sub InstallDemoLicence()
        ' The installer path is wrapped in quote characters so a folder with spaces stays one
        ' argument to mono.
        Dim info As New ProcessStartInfo("mono", Chr(34) & Path.Combine(LauncherFolder, "CASTesterDemoInstaller.exe") & Chr(34) & " internalinstall")
        info.UseShellExecute = False
        Using installer As Process = Process.Start(info)
            installer.WaitForExit()
            ' A failed install stops the test here, before any launcher is opened.
            Assert.Equal(0, installer.ExitCode)
        End Using
    End Sub

    'each test starts from the defaults
    Public Sub New()
        ' xunit builds a new instance for every test, so this runs before each one; File.Delete
        ' does nothing when the file is missing.
        File.Delete(ConfigFile)
    End Sub

    Private Shared Function NewWorkFolder(ByVal kind As String) As String
        ' A random suffix gives every test its own folder, so reports and logs from other tests
        ' cannot be mistaken for this one's.
        Dim work As String = Path.Combine(Path.GetTempPath(), "launcher-" & kind & "-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Return work
    End Function

    Private Shared Function Ctl(ByVal form As Form, ByVal name As String) As Object
        ' Searches nested containers too; a name that matches no control makes the (0) index
        ' throw.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Shared Function OpenLauncher() As CASTesterLauncher
        Dim launcher As New CASTesterLauncher
        launcher.Show()
        ' Lets the window messages queued by Show be handled before the test reads or sets the
        ' controls.
        Application.DoEvents()
        Return launcher
    End Function

    ''' <summary>
    ''' Does action (a click) and returns the text of every message box it shows (each one is closed).
    ''' </summary>
    Private Shared Function Messages(ByVal action As Action) As String
        Dim shown As String = ""
        ' A Windows Forms timer, whose ticks run on this thread only while a message loop runs,
        ' such as the loop of a modal message box opened during action; no tick can run between
        ' the end of action and Stop.
        Dim closer As New Timer
        closer.Interval = 100
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If f.GetType().Name = "MessageBoxForm" Then
                                            For Each fld As Reflection.FieldInfo In f.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                                ' The box's text is read from its private string
                                                ' fields, each followed by a bar, so callers match
                                                ' with Contains or compare the whole result with an
                                                ' empty string.
                                                If fld.FieldType Is GetType(String) Then shown &= CStr(fld.GetValue(f)) & "|"
                                            Next
                                            f.Close()
                                            ' Exit For ends the enumeration after Close has
                                            ' changed OpenForms; a second box waits for the next
                                            ' tick, 100 ms later.
                                            Exit For
                                        End If
                                    Next
                                End Sub
        closer.Start()
        ' Runs synchronously on this thread; a box it shows blocks here until a tick closes it.
        action()
        closer.Stop()
        Return shown
    End Function

    Private Shared Function ClickRun(ByVal launcher As CASTesterLauncher) As String
        ' The message boxes the Run button shows come back as their joined text, empty when none
        ' was shown.
        Return Messages(Sub() CType(Ctl(launcher, "btnRun"), Button).PerformClick())
    End Function

    'The assembly and the script typed relative to the launcher's working folder; beside the
    'assembly, older reports with a gap at 001, which the tester takes
    <Fact>
    Public Sub RunTestsSampleDllWithScriptAndOpensReport()
        Dim work As String = NewWorkFolder("run")
        Dim bin As String = Path.Combine(work, "bin")
        Directory.CreateDirectory(bin)
        File.Copy(Path.Combine(LauncherFolder, "SampleDLL.dll"), Path.Combine(bin, "SampleDLL.dll"))
        File.Copy(Path.Combine(RepoRoot(), "examples/SampleDLL.cs"), Path.Combine(work, "SampleDLL.cs"))
        ' Reports 002 and 003 already exist, so the new report is expected as CasReport001, the
        ' first free number.
        For Each older As String In New String() {"CasReport002.xml", "CasReport002.htm", "CasReport003.xml", "CasReport003.htm"}
            File.WriteAllText(Path.Combine(bin, older), "older")
        Next
        Dim log As String = Path.Combine(work, "xdg-open.log")
        ' Sets XDG_OPEN_LOG for this process and the programs it starts, pointing into this test's
        ' folder; the log is polled below to see which file was opened.
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", log)
        InstallDemoLicence()
        ' The licence check looks beside the shadow copy, so when that differs from the build
        ' folder the freshly installed certificate is copied there too.
        If LoadedLicence <> Licence Then File.Copy(Licence, LoadedLicence, True)

        Dim launcher As CASTesterLauncher = OpenLauncher()
        Dim current As String = Directory.GetCurrentDirectory()
        Try
            ' The relative paths typed below resolve against this working folder; the Finally
            ' block restores it even when an assertion fails.
            Directory.SetCurrentDirectory(work)
            ' The title carries DEMO Edition only once the demo licence is found.
            Assert.Equal("CAS/Tester Launcher - DEMO Edition", launcher.Text)
            CType(Ctl(launcher, "cboAssembly"), ComboBox).Text = "bin/SampleDLL.dll"
            CType(Ctl(launcher, "rdoScript"), RadioButton).Checked = True
            CType(Ctl(launcher, "cboTestScript"), ComboBox).Text = "SampleDLL.cs"
            CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked = False
            Dim shown As String = ClickRun(launcher)
            ' The collected box text is the failure message, so a refused run says why.
            Assert.True(shown = "", shown)
        Finally
            Directory.SetCurrentDirectory(current)
            launcher.Close()
        End Try

        Dim report As String = Path.Combine(bin, "CasReport001.htm")
        Assert.True(File.Exists(report))
        'the shell's open command runs on its own
        Dim waited As Integer = 0
        ' The report is opened outside this process, so the log is polled up to 100 times 100 ms,
        ' about 10 seconds, before its content is checked.
        While Not File.Exists(log) AndAlso waited < 100
            Threading.Thread.Sleep(100)
            waited += 1
        End While
        Assert.Contains(report, File.ReadAllText(log))
        ' Deleted only when every assertion passed, so a failing run leaves its folder to inspect.
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub ClassModeRunsOneTestOfTheClassTemplate()
        Dim work As String = NewWorkFolder("class")
        Dim dll As String = Path.Combine(work, "SampleDLL.dll")
        File.Copy(Path.Combine(LauncherFolder, "SampleDLL.dll"), dll)
        ' Only the log's location is set here; this test never reads it.
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", Path.Combine(work, "xdg-open.log"))
        InstallDemoLicence()

        Dim launcher As CASTesterLauncher = OpenLauncher()
        Try
            Dim names As ComboBox = CType(Ctl(launcher, "cboTestName"), ComboBox)
            ' Switching to Script mode shows no box and leaves a single entry in the test name
            ' list.
            Assert.Equal("", Messages(Sub() CType(Ctl(launcher, "rdoScript"), RadioButton).Checked = True))
            Assert.Equal(1, names.Items.Count)
            'Class mode lists the class template's tests after the prompt
            Assert.Equal("", Messages(Sub() CType(Ctl(launcher, "rdoClass"), RadioButton).Checked = True))
            Dim template As New Xml.XmlDocument
            template.Load(Path.Combine(RepoRoot(), "004_RalnorixCASTester/src/ClassTemplateDescription.resx"))
            ' The list holds the prompt plus one entry per data node of the class template
            ' resource: 12 data nodes would give 13 items.
            Assert.Equal(1 + template.SelectNodes("/root/data").Count, names.Items.Count)
            Assert.Equal("Select a Single Test name to run", names.Items(0).ToString())
            CType(Ctl(launcher, "cboAssembly"), ComboBox).Text = dll
            CType(Ctl(launcher, "txtClassName"), TextBox).Text = "SampleDLL.SampleDLLClass.PubRetInt"
            CType(Ctl(launcher, "rdoSingleTest"), RadioButton).Checked = True
            ' FindString picks the first entry starting with this prefix, ignoring case; if none
            ' does, it gives -1 and the selection is cleared.
            names.SelectedIndex = names.FindString("UIPermission - ")
            CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked = False
            Dim shown As String = ClickRun(launcher)
            Assert.True(shown = "", shown)
        Finally
            launcher.Close()
        End Try

        ' The XML report names UIPermission but not FileIOPermission, showing that only the
        ' selected test ran.
        Dim report As String = File.ReadAllText(Path.Combine(work, "CasReport001.xml"))
        Assert.Contains("UIPermission", report)
        Assert.DoesNotContain("FileIOPermission", report)
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub RunWithoutLicenceCertificateShowsItsMessage()
        Dim work As String = NewWorkFolder("nolicence")
        Dim dll As String = Path.Combine(work, "SampleDLL.dll")
        File.Copy(Path.Combine(LauncherFolder, "SampleDLL.dll"), dll)
        ' Installing first makes sure the certificate exists, since File.Move below throws when
        ' its source is missing.
        InstallDemoLicence()
        Dim launcher As CASTesterLauncher = Nothing
        ' Both the build folder's certificate and the shadow copy's are removed, so none is found;
        ' the Finally block puts the build folder's back.
        File.Move(Licence, Licence & ".away")
        Try
            File.Delete(LoadedLicence)
            launcher = OpenLauncher()
            ' Without a licence the title has no DEMO Edition suffix.
            Assert.Equal("CAS/Tester Launcher", launcher.Text)
            CType(Ctl(launcher, "cboAssembly"), ComboBox).Text = dll
            CType(Ctl(launcher, "txtClassName"), TextBox).Text = "SampleDLL.SampleDLLClass.PubRetInt"
            CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked = False
            Assert.Contains("CAS/Tester license certificate file not found.", ClickRun(launcher))
        Finally
            If launcher IsNot Nothing Then launcher.Close()
            File.Move(Licence & ".away", Licence)
        End Try
        ' A refused run writes no report.
        Assert.Empty(Directory.GetFiles(work, "CasReport*"))
        Directory.Delete(work, True)
    End Sub

    <Theory>
    <InlineData("assembly", "", "Assembly selected was not found")>
    <InlineData("assembly", "notanassembly.txt", "Assembly selected is not a valid .NET Assembly")>
    <InlineData("script", "missing.vb", "The TestScript file selected was not found")>
    <InlineData("singletest", "", "Please select a Test Name to run")>
    <InlineData("xslt", "", "Please specify the XSLT file to use as an alternate report template.")>
    <InlineData("xslt", "missing.xslt", "The XSLT file selected was not found")>
    <InlineData("delay", "-1", "Please specify a timeout value greater than or equal to 0")>
    <InlineData("completion", "x", "Please specify a timeout value greater than or equal to 0")>
    Public Sub RunRefusesBadChoices(ByVal field As String, ByVal value As String, ByVal message As String)
        Dim work As String = NewWorkFolder("check")
        File.WriteAllText(Path.Combine(work, "notanassembly.txt"), "text")
        Dim launcher As CASTesterLauncher = OpenLauncher()
        Try
            'a good choice everywhere but the field under test
            CType(Ctl(launcher, "cboAssembly"), ComboBox).Text = GetType(CASTesterLauncher).Assembly.Location
            CType(Ctl(launcher, "rdoClass"), RadioButton).Checked = True
            Select Case field
                Case "assembly"
                    ' An empty value stays empty; combining it with work would name the work
                    ' folder itself instead.
                    CType(Ctl(launcher, "cboAssembly"), ComboBox).Text = If(value = "", "", Path.Combine(work, value))
                Case "script"
                    CType(Ctl(launcher, "rdoScript"), RadioButton).Checked = True
                    CType(Ctl(launcher, "cboTestScript"), ComboBox).Text = Path.Combine(work, value)
                Case "singletest"
                    CType(Ctl(launcher, "rdoSingleTest"), RadioButton).Checked = True
                Case "xslt"
                    CType(Ctl(launcher, "chkAlternateXslt"), CheckBox).Checked = True
                    CType(Ctl(launcher, "cboXslt"), ComboBox).Text = If(value = "", "", Path.Combine(work, value))
                Case "delay"
                    ' Both a negative number and a non-number get the same timeout message.
                    CType(Ctl(launcher, "txtDelayStart"), TextBox).Text = value
                Case "completion"
                    CType(Ctl(launcher, "txtCompletion"), TextBox).Text = value
            End Select
            Assert.Contains(message, ClickRun(launcher))
        Finally
            launcher.Close()
        End Try
        ' No report appears in the work folder after a refusal.
        Assert.Empty(Directory.GetFiles(work, "CasReport*"))
    End Sub

    <Fact>
    Public Sub SettingsSurviveARestart()
        ' A settings file written by hand in the format the launcher reads: two recent assemblies,
        ' a script, an XSLT file, Script and AllTest modes and both timeouts.
        File.WriteAllText(ConfigFile, _
            "<RalnorixCASTester><RecentTests><FileNames>/a/one.dll</FileNames><FileNames>/a/two.exe</FileNames>" & _
            "<TestScriptNames>/s/script.vb</TestScriptNames></RecentTests><Options><TestMethod>Script</TestMethod>" & _
            "<Run>AllTest</Run><AllowAbort>False</AllowAbort><ReportInNewWindow>True</ReportInNewWindow>" & _
            "<XSLT><UseAlternateFile>True</UseAlternateFile><XSLTRecentFiles>/x/report.xslt</XSLTRecentFiles></XSLT>" & _
            "<TimeOut DelayStart=""250"" Completion=""7000"" /><CommandLine>/extra</CommandLine></Options></RalnorixCASTester>")
        Dim launcher As CASTesterLauncher = OpenLauncher()
        Try
            ' The recent assemblies fill the list in file order.
            Assert.Equal(New Object() {"/a/one.dll", "/a/two.exe"}, CType(Ctl(launcher, "cboAssembly"), ComboBox).Items.Cast(Of Object).ToArray())
            Assert.Equal("/s/script.vb", CType(Ctl(launcher, "cboTestScript"), ComboBox).Text)
            Assert.Equal("/x/report.xslt", CType(Ctl(launcher, "cboXslt"), ComboBox).Text)
            Assert.True(CType(Ctl(launcher, "rdoScript"), RadioButton).Checked)
            Assert.False(CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked)
            Assert.True(CType(Ctl(launcher, "chkAlternateXslt"), CheckBox).Checked)
            Assert.Equal("250", CType(Ctl(launcher, "txtDelayStart"), TextBox).Text)
            Assert.Equal("7000", CType(Ctl(launcher, "txtCompletion"), TextBox).Text)
            Assert.Equal("/extra", CType(Ctl(launcher, "txtCommandLine"), TextBox).Text)
            'change every option, then restart
            CType(Ctl(launcher, "rdoClass"), RadioButton).Checked = True
            CType(Ctl(launcher, "rdoSingleTest"), RadioButton).Checked = True
            CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked = True
            CType(Ctl(launcher, "chkNewWindow"), CheckBox).Checked = False
            CType(Ctl(launcher, "chkAlternateXslt"), CheckBox).Checked = False
            CType(Ctl(launcher, "txtDelayStart"), TextBox).Text = "0"
            CType(Ctl(launcher, "txtCompletion"), TextBox).Text = "1234"
            ' XML-special characters check that the value is escaped when written and read back
            ' unchanged.
            CType(Ctl(launcher, "txtCommandLine"), TextBox).Text = "/more & <less>"
        Finally
            launcher.Close()
        End Try

        launcher = OpenLauncher()
        Try
            ' The recent assemblies are still the same two after the restart.
            Assert.Equal(2, CType(Ctl(launcher, "cboAssembly"), ComboBox).Items.Count)
            Assert.True(CType(Ctl(launcher, "rdoClass"), RadioButton).Checked)
            Assert.True(CType(Ctl(launcher, "rdoSingleTest"), RadioButton).Checked)
            Assert.True(CType(Ctl(launcher, "chkAllowAbort"), CheckBox).Checked)
            Assert.False(CType(Ctl(launcher, "chkNewWindow"), CheckBox).Checked)
            Assert.False(CType(Ctl(launcher, "chkAlternateXslt"), CheckBox).Checked)
            Assert.Equal("0", CType(Ctl(launcher, "txtDelayStart"), TextBox).Text)
            Assert.Equal("1234", CType(Ctl(launcher, "txtCompletion"), TextBox).Text)
            Assert.Equal("/more & <less>", CType(Ctl(launcher, "txtCommandLine"), TextBox).Text)
        Finally
            launcher.Close()
            ' Removed so the file written here cannot reach a later test.
            File.Delete(ConfigFile)
        End Try
    End Sub

    'an older settings file without TimeOut keeps the default times
    <Fact>
    Public Sub SettingsWithoutTimeOutKeepTheDefaults()
        File.WriteAllText(ConfigFile, "<RalnorixCASTester><Options><TestMethod>Script</TestMethod></Options></RalnorixCASTester>" & vbLf)
        Dim delayStart As String = Nothing
        ' The launcher is opened on its own STA thread so that a hang while reading the settings
        ' blocks only that thread; as a background thread it cannot keep the test process alive.
        Dim opener As New Threading.Thread(Sub()
                                               Dim launcher As CASTesterLauncher = OpenLauncher()
                                               delayStart = CType(Ctl(launcher, "txtDelayStart"), TextBox).Text
                                               launcher.Close()
                                           End Sub)
        opener.IsBackground = True
        opener.SetApartmentState(Threading.ApartmentState.STA)
        opener.Start()

        ' Waits at most 20 seconds; a completed Join also makes delayStart, set on the other
        ' thread, visible here.
        Assert.True(opener.Join(20000), "the launcher hangs reading its settings")
        ' With no TimeOut element the delay box keeps its default of 1000.
        Assert.Equal("1000", delayStart)
    End Sub

End Class
