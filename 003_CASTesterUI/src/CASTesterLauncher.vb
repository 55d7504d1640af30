Option Strict On
''' <summary>
''' The CAS/Tester Launcher window: picks the assembly, test script or class and options, runs the
''' tester and shows its report. Started on its own through Main, or by the add-ins with RunAsAddIn
''' set to True.
''' </summary>
Public Class CASTesterLauncher

    'Shared members of the add-in's Connect class, called by reflection since the add-in references
    'the launcher and not the other way round.
    Private Const EnumerateValidProjectsName As String = "EnumerateValidProjects"
    Private Const DisplayReportInIDEName As String = "DisplayReportInIDE"
    Private Const OpenReportInNewWindowName As String = "OpenReportInNewWindow"
    Private Const ActiveOtherWindowName As String = "ActiveOtherWindow"
    Private Const AddInFormClosingName As String = "AddInFormClosing"

    'The licence resource embedded in the launcher, as in the tester and the installer
    Private Const LicenseResourceName As String = "CASTester10"
    'The tester's exit code for a licence error; other failures give 1
    Private Const LicenseErrorExitCode As Integer = 2
    'The desktop's open-a-document command on Unix hosts
    Private Const ShellOpenName As String = "xdg-open"

    'Path of the element whose attributes hold the timeouts in the saved settings file
    Private Shared ReadOnly mp_timeoutpath As String() = {"RalnorixCASTester", "Options", "TimeOut"}

    Private m_runAsAddIn As Boolean
    Private m_addInAssembly As Reflection.Assembly
    Private m_settings As CASTestSettings

    ''' <summary>
    ''' One entry of the single test list in Class mode: a key of the class template and its
    ''' description.
    ''' </summary>
    Private Class TestNameItem
        Friend Key As String
        Friend Description As String
        Public Overrides Function ToString() As String
            Return Key & " - " & Description
        End Function
    End Class

    ''' <summary>
    ''' The launcher as a program of its own (not hosted in the IDE).
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Dim launcher As New CASTesterLauncher
        launcher.RunAsAddIn = False
        Application.Run(launcher)
    End Sub

    ''' <summary>
    ''' Creates the launcher window; its settings are read when it loads.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True when a Visual Studio add-in opened the launcher; set by that add-in before Show, so
    ''' the launcher knows which add-in to call back.
    ''' </summary>
    Public Property RunAsAddIn() As Boolean
        Get
            Return m_runAsAddIn
        End Get
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
        Set(ByVal Value As Boolean)
            m_runAsAddIn = Value
            If Value Then m_addInAssembly = Reflection.Assembly.GetCallingAssembly()
        End Set
    End Property

    ''' <summary>
    ''' The launcher's folder: the tester, the licence certificate and the settings file sit there.
    ''' CodeBase keeps the folder it was started from when the assembly is shadow copied.
    ''' </summary>
    Private Shared ReadOnly Property LauncherFolder() As String
        Get
            Return IO.Path.GetDirectoryName(New Uri(GetType(CASTesterLauncher).Assembly.CodeBase).LocalPath)
        End Get
    End Property

#Region "Add-in calls"

    ''' <summary>
    ''' Calls a Shared member of the Connect class of the add-in (an assembly named after AddInName)
    ''' that opened the launcher; Nothing when no add-in did.
    ''' </summary>
    Private Function CallAddIn(ByVal memberName As String, ByVal flags As Reflection.BindingFlags, _
                                      ByVal ParamArray args() As Object) As Object
        If m_addInAssembly Is Nothing OrElse Not m_addInAssembly.GetName().Name.StartsWith(AddInName) Then Return Nothing
        Dim connectType As Type = m_addInAssembly.GetType(AddInConnectName)
        If connectType Is Nothing Then Return Nothing
        Return connectType.InvokeMember(memberName, flags Or Reflection.BindingFlags.Public Or _
            Reflection.BindingFlags.Static, Nothing, Nothing, args)
    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' Reads the settings file beside the launcher; a missing file leaves the defaults.
    ''' </summary>
    Private Sub LoadSettings()
        Dim configfile As String = IO.Path.Combine(LauncherFolder, CASTestSettings.DefaultConfigFileName)
        m_settings = New CASTestSettings(configfile)
        If Not IO.File.Exists(configfile) Then Return

        Dim xmldoc As New Xml.XmlDocument
        xmldoc.Load(configfile)
        For Each node As Xml.XmlNode In xmldoc.SelectNodes("/RalnorixCASTester/RecentTests/FileNames")
            m_settings.AddFileName(node.InnerText)
        Next
        For Each node As Xml.XmlNode In xmldoc.SelectNodes("/RalnorixCASTester/RecentTests/TestScriptNames")
            m_settings.AddTestScriptName(node.InnerText)
        Next
        For Each node As Xml.XmlNode In xmldoc.SelectNodes("/RalnorixCASTester/Options/XSLT/XSLTRecentFiles")
            m_settings.AddXsltFileName(node.InnerText)
        Next
        m_settings.TestMethod = CType(IIf(OptionText(xmldoc, "TestMethod") = "Script", _
            CASTestSettings.TestMethodEnum.TESTSCRIPT, CASTestSettings.TestMethodEnum.TESTCLASS), CASTestSettings.TestMethodEnum)
        m_settings.RunType = CType(IIf(OptionText(xmldoc, "Run") = "SingleTest", _
            CASTestSettings.RunTypeEnum.RUNSINGLETEST, CASTestSettings.RunTypeEnum.RUNALLTEST), CASTestSettings.RunTypeEnum)
        m_settings.AllowAbort = OptionText(xmldoc, "AllowAbort") <> "False"
        m_settings.ReportInNewWindow = OptionText(xmldoc, "ReportInNewWindow") <> "False"
        m_settings.UseAlternateFile = OptionText(xmldoc, "XSLT/UseAlternateFile") = "True"
        m_settings.CommandLine = OptionText(xmldoc, "CommandLine")

        Dim value As String = TimeOutAttribute(configfile, "DelayStart")
        If value IsNot Nothing Then m_settings.DelayStart = CInt(value)
        value = TimeOutAttribute(configfile, "Completion")
        If value IsNot Nothing Then m_settings.Completion = CInt(value)
    End Sub

    Private Shared Function OptionText(ByVal xmldoc As Xml.XmlDocument, ByVal path As String) As String
        Dim node As Xml.XmlNode = xmldoc.SelectSingleNode("/RalnorixCASTester/Options/" & path)
        If node Is Nothing Then Return ""
        Return node.InnerText
    End Function

    ''' <summary>
    ''' One attribute of the TimeOut element, or Nothing when it is not there.
    ''' </summary>
    Private Shared Function TimeOutAttribute(ByVal configfile As String, ByVal name As String) As String
        Dim reader As New Xml.XmlTextReader(configfile)
        Try
            If CASTestSettings.MyXMLTextSearch(reader, mp_timeoutpath, New String() {name}) Then
                Return reader.Value
            End If
            Return Nothing
        Finally
            reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings in the controls.
    ''' </summary>
    Private Sub ShowSettings()
        Dim index As Integer
        rdoClass.Checked = m_settings.TestMethod = CASTestSettings.TestMethodEnum.TESTCLASS
        rdoScript.Checked = Not rdoClass.Checked
        rdoAllTests.Checked = m_settings.RunType = CASTestSettings.RunTypeEnum.RUNALLTEST
        rdoSingleTest.Checked = Not rdoAllTests.Checked
        chkAllowAbort.Checked = m_settings.AllowAbort
        chkNewWindow.Checked = m_settings.ReportInNewWindow
        chkAlternateXslt.Checked = m_settings.UseAlternateFile
        txtDelayStart.Text = m_settings.DelayStart.ToString
        txtCompletion.Text = m_settings.Completion.ToString
        txtCommandLine.Text = m_settings.CommandLine

        InitAssemblyList()
        cboTestScript.Items.Clear()
        For index = 0 To m_settings.TestScriptCount - 1
            cboTestScript.Items.Add(m_settings.TestScriptName(index))
        Next
        If cboTestScript.Items.Count > 0 Then cboTestScript.SelectedIndex = 0
        cboXslt.Items.Clear()
        For index = 0 To m_settings.XsltFileCount - 1
            cboXslt.Items.Add(m_settings.XSLTFileName(index))
        Next
        If cboXslt.Items.Count > 0 Then cboXslt.SelectedIndex = 0
        EnableControls()
    End Sub

    ''' <summary>
    ''' Takes the options from the controls into the settings.
    ''' </summary>
    Private Sub KeepSettings()
        m_settings.TestMethod = CType(IIf(rdoScript.Checked, CASTestSettings.TestMethodEnum.TESTSCRIPT, _
            CASTestSettings.TestMethodEnum.TESTCLASS), CASTestSettings.TestMethodEnum)
        m_settings.RunType = CType(IIf(rdoSingleTest.Checked, CASTestSettings.RunTypeEnum.RUNSINGLETEST, _
            CASTestSettings.RunTypeEnum.RUNALLTEST), CASTestSettings.RunTypeEnum)
        m_settings.AllowAbort = chkAllowAbort.Checked
        m_settings.ReportInNewWindow = chkNewWindow.Checked
        m_settings.UseAlternateFile = chkAlternateXslt.Checked
        m_settings.CommandLine = txtCommandLine.Text
        Dim value As Integer
        If Integer.TryParse(txtDelayStart.Text, value) Then m_settings.DelayStart = value
        If Integer.TryParse(txtCompletion.Text, value) Then m_settings.Completion = value
    End Sub

    ''' <summary>
    ''' Puts filename at the top of a recent list and of its combo box.
    ''' </summary>
    Private Sub MakeRecent(ByVal filename As String, ByVal combo As ComboBox)
        Dim index As Integer
        If combo Is cboAssembly Then
            index = m_settings.FindFileName(filename, True)
            If index >= 0 Then m_settings.RemoveFileName(index)
            m_settings.InsertFileName(filename, 0)
        ElseIf combo Is cboTestScript Then
            index = m_settings.FindTestScriptName(filename, True)
            If index >= 0 Then m_settings.RemoveTestScriptName(index)
            m_settings.InsertTestScriptName(filename, 0)
        Else
            index = m_settings.FindXSLTFileName(filename, True)
            If index >= 0 Then m_settings.RemoveXSLTFileName(index)
            m_settings.InsertXSLTFileName(filename, 0)
        End If
        index = combo.FindStringExact(filename)
        If index >= 0 Then combo.Items.RemoveAt(index)
        combo.Items.Insert(0, filename)
        combo.SelectedIndex = 0
    End Sub

#End Region

    ''' <summary>
    ''' Fills the assembly list from the recent files and, in the IDE, the solution's outputs.
    ''' </summary>
    Public Sub InitAssemblyList()
        Dim current As String = cboAssembly.Text
        cboAssembly.Items.Clear()
        For index As Integer = 0 To m_settings.FileNameCount - 1
            cboAssembly.Items.Add(m_settings.FileName(index))
        Next
        If m_runAsAddIn Then
            Dim projects As ArrayList = CType(CallAddIn(EnumerateValidProjectsName, Reflection.BindingFlags.InvokeMethod), ArrayList)
            If projects IsNot Nothing Then
                For Each output As String In projects
                    If cboAssembly.FindStringExact(output) < 0 Then cboAssembly.Items.Add(output)
                Next
            End If
        End If
        If current.Length > 0 Then
            cboAssembly.Text = current
        ElseIf cboAssembly.Items.Count > 0 Then
            cboAssembly.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills the single test list: in Class mode the class template's tests less those its filter
    ''' names; in Script mode the test name is typed.
    ''' </summary>
    Private Sub InitTestNameList()
        cboTestName.Items.Clear()
        cboTestName.Items.Add(SelectSingleTestPrompt)
        If rdoClass.Checked Then
            Dim thisAssembly As Reflection.Assembly = GetType(CASTesterLauncher).Assembly
            If thisAssembly.GetManifestResourceInfo(ClassTemplateResourceName) Is Nothing Then
                MsgBox(MissingTemplateResourceMessage, MsgBoxStyle.Exclamation, AppTitle)
            Else
                Try
                    Dim filter As New Hashtable
                    If thisAssembly.GetManifestResourceInfo(ClassTemplateFilterResourceName) IsNot Nothing Then
                        Dim filterset As Resources.ResourceSet = New Resources.ResourceManager(ClassTemplateFilterTypeName, thisAssembly) _
                            .GetResourceSet(Globalization.CultureInfo.InvariantCulture, True, True)
                        For Each entry As DictionaryEntry In filterset
                            filter(entry.Key) = entry.Value
                        Next
                    End If
                    Dim names As New ArrayList
                    Dim templateset As Resources.ResourceSet = New Resources.ResourceManager(ClassTemplateTypeName, thisAssembly) _
                        .GetResourceSet(Globalization.CultureInfo.InvariantCulture, True, True)
                    For Each entry As DictionaryEntry In templateset
                        If Not filter.ContainsKey(entry.Key) Then names.Add(entry.Key)
                    Next
                    names.Sort()
                    For Each key As String In names
                        Dim item As New TestNameItem
                        item.Key = key
                        item.Description = templateset.GetString(key)
                        cboTestName.Items.Add(item)
                    Next
                Catch ex As Exception
                    MsgBox(ResourceErrorMessage & ": " & ex.Message, MsgBoxStyle.Exclamation, AppTitle)
                End Try
            End If
        End If
        cboTestName.SelectedIndex = 0
    End Sub

    Private Sub EnableControls()
        txtClassName.Enabled = rdoClass.Checked
        cboTestScript.Enabled = rdoScript.Checked
        btnBrowseScript.Enabled = rdoScript.Checked
        cboTestName.Enabled = rdoSingleTest.Checked
        cboXslt.Enabled = chkAlternateXslt.Checked
        btnBrowseXslt.Enabled = chkAlternateXslt.Checked
    End Sub

    ''' <summary>
    ''' Verifies the licence certificate beside the launcher and sets the title from it (DemoAppTitle
    ''' for a demo licence). Returns Nothing for a valid licence, else the message for its state.
    ''' </summary>
    Private Function CheckLicense() As String
        Try
            Dim license As New Ralnorix.MachineLicense.ClientLicense(LicenseResourceName)
            'The activator's address, built as the installer builds it
            license.LicenseServers = New String() {WebsiteUrl.Replace(WriteMode & WriteMode & WriteMode, DlsPrefix) & _
                ForwardSlash & DlsServerName & ForwardSlash & ActivatorWord & DotSeparator & AsmxWord}
            Dim status As Ralnorix.MachineLicense.ValidationStatus = license.VerifyLicense(False)
            If license.DemoVersion Then
                Me.Text = DemoAppTitle
            Else
                Me.Text = AppTitle
            End If
            If Not IO.File.Exists(license.LicenseFilePath) Then Return LicenseFileMissingMessage
            Select Case status
                Case Ralnorix.MachineLicense.ValidationStatus.Success, Ralnorix.MachineLicense.ValidationStatus.TempSuccess
                    Return Nothing
                Case Ralnorix.MachineLicense.ValidationStatus.DemoExpired
                    Return DemoExpiredMessage
                Case Else
                    Return LicenseErrorMessage
            End Select
        Catch ex As Exception
            Return LicenseErrorMessage
        End Try
    End Function

    Private Sub CASTesterLauncher_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckLicense()
        LoadSettings()
        'Checking the test method's radio button fills the single test list
        ShowSettings()
    End Sub

    Private Sub CASTesterLauncher_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        KeepSettings()
        m_settings.Output().Save(m_settings.ConfigFile)
        If m_runAsAddIn Then
            CallAddIn(AddInFormClosingName, Reflection.BindingFlags.InvokeMethod)
            CallAddIn(ActiveOtherWindowName, Reflection.BindingFlags.InvokeMethod)
        End If
    End Sub

    Private Sub TestMethod_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoClass.CheckedChanged, rdoScript.CheckedChanged
        If CType(sender, RadioButton).Checked AndAlso m_settings IsNot Nothing Then
            EnableControls()
            InitTestNameList()
        End If
    End Sub

    Private Sub Options_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoAllTests.CheckedChanged, rdoSingleTest.CheckedChanged, chkAlternateXslt.CheckedChanged
        EnableControls()
    End Sub

    ''' <summary>
    ''' Lets the user pick a file with filter; the choice goes into combo.
    ''' </summary>
    Private Sub BrowseFile(ByVal combo As ComboBox, ByVal filter As String)
        dlgOpenFile.Filter = filter
        dlgOpenFile.FileName = combo.Text
        If dlgOpenFile.ShowDialog(Me) = DialogResult.OK Then
            combo.Text = dlgOpenFile.FileName
        End If
    End Sub

    Private Sub btnBrowseAssembly_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseAssembly.Click
        BrowseFile(cboAssembly, AssemblyFilter)
    End Sub

    Private Sub btnBrowseScript_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseScript.Click
        BrowseFile(cboTestScript, TestScriptFilter)
    End Sub

    Private Sub btnBrowseXslt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseXslt.Click
        BrowseFile(cboXslt, TransformFilter)
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Shared Function Quote(ByVal text As String) As String
        Return """" & text & """"
    End Function

    ''' <summary>
    ''' Checks the choices, runs the tester on them and opens the report it writes.
    ''' </summary>
    Private Sub btnRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Dim assemblyfile As String = cboAssembly.Text.Trim
        Dim scriptfile As String = cboTestScript.Text.Trim
        Dim xsltfile As String = cboXslt.Text.Trim
        Dim testname As String = ""
        Dim delaystart As Integer
        Dim completion As Integer

        If Not IO.File.Exists(assemblyfile) Then
            MsgBox(AssemblyNotFoundMessage, MsgBoxStyle.Exclamation, FileNotFoundTitle)
            Return
        End If
        Try
            Reflection.AssemblyName.GetAssemblyName(assemblyfile)
        Catch ex As BadImageFormatException
            MsgBox(InvalidAssemblyMessage, MsgBoxStyle.Exclamation, InvalidAssemblyTitle)
            Return
        Catch ex As Exception
            MsgBox(AssemblyInfoErrorMessage & ": " & ex.Message, MsgBoxStyle.Exclamation, InvalidAssemblyTitle)
            Return
        End Try
        If rdoScript.Checked AndAlso Not IO.File.Exists(scriptfile) Then
            MsgBox(ScriptNotFoundMessage, MsgBoxStyle.Exclamation, FileNotFoundTitle)
            Return
        End If
        If rdoSingleTest.Checked Then
            If TypeOf cboTestName.SelectedItem Is TestNameItem Then
                testname = CType(cboTestName.SelectedItem, TestNameItem).Key
            ElseIf cboTestName.Text <> SelectSingleTestPrompt Then
                testname = cboTestName.Text.Trim
            End If
            If testname.Length = 0 Then
                MsgBox(SelectTestNameMessage, MsgBoxStyle.Exclamation, AppTitle)
                Return
            End If
        End If
        If chkAlternateXslt.Checked Then
            If xsltfile.Length = 0 Then
                MsgBox(AlternateXsltPrompt, MsgBoxStyle.Exclamation, AppTitle)
                Return
            ElseIf Not IO.File.Exists(xsltfile) Then
                MsgBox(XsltNotFoundMessage, MsgBoxStyle.Exclamation, FileNotFoundTitle)
                Return
            End If
        End If
        If Not Integer.TryParse(txtDelayStart.Text, delaystart) OrElse delaystart < 0 OrElse _
           Not Integer.TryParse(txtCompletion.Text, completion) OrElse completion < 0 Then
            MsgBox(TimeoutRangeMessage, MsgBoxStyle.Exclamation, AppTitle)
            Return
        End If

        'The choices are good: keep them
        KeepSettings()
        MakeRecent(assemblyfile, cboAssembly)
        If rdoScript.Checked Then MakeRecent(scriptfile, cboTestScript)
        If chkAlternateXslt.Checked Then MakeRecent(xsltfile, cboXslt)

        Dim args As New System.Text.StringBuilder
        If rdoScript.Checked Then
            args.Append(Quote(IO.Path.GetFullPath(scriptfile))).Append(" ")
        Else
            args.Append(Quote(ClassArg & txtClassName.Text.Trim)).Append(" ")
        End If
        args.Append(AssemblyFileArg).Append(Quote(IO.Path.GetFullPath(assemblyfile))).Append(" ")
        If testname.Length > 0 Then args.Append(Quote(TestArg & testname)).Append(" ")
        args.Append(StartTimeArg).Append(delaystart).Append(" ")
        args.Append(TestTimeoutArg).Append(completion).Append(" ")
        args.Append(AbortArg).Append(chkAllowAbort.Checked)
        If chkAlternateXslt.Checked Then args.Append(" ").Append(HtmlReportArg).Append(Quote(IO.Path.GetFullPath(xsltfile)))
        If txtCommandLine.Text.Trim.Length > 0 Then args.Append(" ").Append(txtCommandLine.Text.Trim)

        Dim exitcode As Integer
        Dim errors As String
        Dim output As String
        Try
            Dim info As New ProcessStartInfo(IO.Path.Combine(LauncherFolder, ExecutableName), args.ToString)
            info.UseShellExecute = False
            info.RedirectStandardError = True
            info.RedirectStandardOutput = True
            info.WorkingDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(assemblyfile))
            Using tester As Process = Process.Start(info)
                'Both streams are read at once, so that neither fills up while the other is read
                Dim outputreader As Threading.Tasks.Task(Of String) = tester.StandardOutput.ReadToEndAsync()
                errors = tester.StandardError.ReadToEnd()
                output = outputreader.Result
                tester.WaitForExit()
                exitcode = tester.ExitCode
            End Using
        Catch ex As Exception
            MsgBox(ExecuteErrorPrefix & ex.Message, MsgBoxStyle.Critical, AppTitle)
            Return
        End Try

        If exitcode = LicenseErrorExitCode Then
            Dim message As String = CheckLicense()
            If message Is Nothing Then message = LicenseErrorMessage
            MsgBox(message, MsgBoxStyle.Critical, LicenseErrorTitle)
            Return
        ElseIf exitcode <> 0 Then
            MsgBox(ExecuteErrorPrefix & errors, MsgBoxStyle.Critical, AppTitle)
            Return
        End If

        OpenReport(output)
    End Sub

    ''' <summary>
    ''' Opens the HTML page of the report the tester wrote: in the IDE through the add-in, else
    ''' through the shell.
    ''' </summary>
    ''' <param name="output">What the tester printed; its last line is the report's .xml path.</param>
    Private Sub OpenReport(ByVal output As String)
        Dim report As String = output.TrimEnd()
        report = report.Substring(report.LastIndexOf(ControlChars.Lf) + 1)
        If report.Length = 0 Then Return
        'The tester's report name starts with a Windows separator
        report = IO.Path.ChangeExtension(report.Replace(BackSlash, IO.Path.DirectorySeparatorChar), HtmExtension)

        If m_runAsAddIn Then
            CallAddIn(OpenReportInNewWindowName, Reflection.BindingFlags.SetProperty, chkNewWindow.Checked)
            CallAddIn(DisplayReportInIDEName, Reflection.BindingFlags.InvokeMethod, report)
        Else
            Try
                'A shell-execute of a document; Mono does not hand it on to the desktop's xdg-open, so
                'on Unix hosts that is started here
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    Process.Start(ShellOpenName, Quote(report))
                Else
                    Process.Start(report)
                End If
            Catch ex As Exception
                MsgBox(ReportOpenErrorPrefix & report & ": " & ex.Message, MsgBoxStyle.Exclamation, FileOpenErrorTitle)
            End Try
        End If
    End Sub

End Class
