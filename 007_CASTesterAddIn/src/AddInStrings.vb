' Holds the add-in's shared text constants and the Connect class that plugs the CAS/Tester
' launcher into the Visual Studio IDE. OnConnection stores the DTE object in a shared field, wires
' the solution events and, on startup connections, creates a named command and places it first on
' the Tools menu. QueryStatus reports that command as enabled, and Exec either creates the single
' shared launcher dialog or restores and activates the one already open. The Shared helpers
' (project output enumeration, report display, window activation, IDE handle) all read the shared
' DTE field, so they work only after OnConnection has run. AddInFormClosing clears the shared
' dialog so the next Exec builds a new one, and project added or renamed events refresh the open
' dialog's assembly list.
Option Strict On

Imports EnvDTE
Imports Extensibility
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Friend constants used across the assembly. The command-line switch constants differ in their
''' last character: "/AF " and "/HR " end in a space, so a value appended to them is separated by a
''' blank, while the others end in "=" and take the value directly after it.
''' </summary>
Friend Module AddInStrings
    ''Common Constants
    Friend Const AppTitle = "CAS/Tester Launcher"
    Friend Const DemoAppTitle = "CAS/Tester Launcher - DEMO Edition"

    ''' <summary>
    ''' Composite format for a report name: String.Format(ReportFileNameFormat, 7) gives
    ''' "\CasReport007.xml", and 1234 gives "\CasReport1234.xml", because "000" pads to at least
    ''' three digits. The leading backslash lets the result be appended straight to a directory
    ''' path.
    ''' </summary>
    Friend Const ReportFileNameFormat = "\CasReport{0:000}.xml"
    ''' <summary>
    ''' Kept lowercase because DisplayReportInIDE lowercases the file's extension before comparing
    ''' it with this value, so an uppercase constant would never match.
    ''' </summary>
    Friend Const HtmlExtension = ".htm"

    ''' <summary>
    ''' This and ClassTemplateResourceFileName hold identical text. ClassTemplateBaseName is the
    ''' same name without ".resources", which is the form a ResourceManager base name takes.
    ''' </summary>
    Friend Const ClassTemplateResourceName = "CASTesterAddIn.ClassTemplateDescription.resources"
    Friend Const ClassTemplateBaseName = "CASTesterAddIn.ClassTemplateDescription"

    Friend Const ClassTemplateResourceFileName = "CASTesterAddIn.ClassTemplateDescription.resources"
    Friend Const ConstructorTypeName = "Constructor"

    Friend Const TesterExecutableName As String = "Ralnorix.CASTester11.exe"

    Friend Const ActivatorServiceUrl = "http://licensing.example/Server/activator.asmx"

    'Demo edition specific items
    Friend Const DemoExpiredMessage As String = "This demo edition of CAS/Tester has expired."

    ''' <summary>
    ''' Switch prefixes for the tester's command line; each switch is followed by its value.
    ''' </summary>
    Friend Const StartTimeSwitch As String = "/ST="
    Friend Const ClassSwitch As String = "/CL="
    Friend Const TestSwitch As String = "/TE="
    Friend Const TimeoutSwitch As String = "/TT="
    Friend Const AssemblyFileSwitch As String = "/AF "
    Friend Const HtmlReportSwitch As String = "/HR "
    Friend Const AllowAbortSwitch As String = "/AR="


    'Dialog Options constants
    Friend Const TestScriptFileFilter As String = _
       "Test Scripts|*.vb;*.cs|All files|*.*"

    Friend Const AssemblyFileFilter As String = _
        "Assembly files|*.exe;*.dll|All files|*.*"

    Friend Const TransformationFileFilter As String = _
        "Transformation files|*.xslt;*.dll|All files|*.*"

    'Reserving for Single test line.
    Friend Const SelectSingleTestMessage As String = "Select a Single Test name to run"

    'Error messages
    Friend Const MissingTemplateResourceMessage As String = "Missing ClassTemplateDescription resource"
    Friend Const LocalizedResourceErrorMessage As String = "Error occurred retrieving localized resource"

    Friend Const AssemblyNotFoundMessage As String = "Assembly selected was not found"
    Friend Const InvalidAssemblyMessage As String = "Assembly selected is not a valid .NET Assembly"
    Friend Const TestScriptNotFoundMessage As String = "The TestScript file selected was not found"

    Friend Const SelectTestNameMessage As String = "Please select a Test Name to run"
    Friend Const XsltNotFoundMessage As String = "The XSLT file selected was not found"
    Friend Const SpecifyXsltMessage As String = "Please specify the XSLT file to use as an alternate report template."

    Friend Const InvalidTimeoutMessage As String = "Please specify a timeout value greater than or equal to 0"

    Friend Const ExecuteFailedMessage As String = "Unable to execute CAS/Tester: "
    Friend Const LicenseErrorMessage As String = "CAS/Tester encountered a license error. Either the license certificate is invalid or the evaluation period has expired."

    Friend Const LicenseErrorTitle As String = "CAS/Tester License Error"

    Friend Const FileNotFoundTitle As String = "File Not Found"
    Friend Const InvalidAssemblyTitle As String = "Invalid Assembly File"
    Friend Const AssemblyInfoErrorMessage As String = "Error occurred loading Assembly File information"

    'Add-in registration and command constants
    Friend Const AddInName As String = "CASTesterAddIn11"
    ''' <summary>
    ''' Same text as the GuidAttribute on Connect; the two must stay identical.
    ''' </summary>
    Friend Const AddInGuid As String = "E4683ECF-F033-4D48-8DA6-57A8101B50ED"
    Friend Const ProgIdName As String = "CASTesterAddIn11.Connect"
    ''' <summary>
    ''' The ProgId, a dot and AddInName. This is the full name Visual Studio gives a command created
    ''' by AddNamedCommand, and it is the name Exec and QueryStatus compare against.
    ''' </summary>
    Friend Const ExecuteCommandName As String = "CASTesterAddIn11.Connect.CASTesterAddIn11"
    Friend Const CommandDescription As String = "Launches the Addin for CAS/Tester"
    Friend Const ToolsMenuName As String = "Tools"

    'Project property names
    Friend Const OutputTypeProperty As String = "OutputType"
    Friend Const OutputPathProperty As String = "OutputPath"
    Friend Const FullPathProperty As String = "FullPath"
    Friend Const OutputFileNameProperty As String = "OutputFileName"
    Friend Const StartArgumentsProperty As String = "StartArguments"

    Friend Const HtmlFileExtension As String = ".htm"
    Friend Const XmlExtension As String = ".xml"
    Friend Const DrivePathSeparator As String = ":"

    Friend Const DisconnectErrorPrefix As String = "Error in Disconnect: "
    Friend Const AddInPlacementErrorPrefix As String = "Error in placing Addin for CAS/Tester: "
    Friend Const CouldNotOpenReportPrefix As String = "Could not open report file "
    Friend Const ReportFileMissingTitle As String = "Report file missing"
    Friend Const ErrorOpeningFileTitle As String = "Error opening file"
    Friend Const SecurityDenyMessage As String = "Denies all resources. Execution not blocked."

End Module


    ''' <summary>
    ''' The object for implementing an Add-in.
    ''' </summary>
    ''' <seealso class='IDTExtensibility2' />
    <GuidAttribute("E4683ECF-F033-4D48-8DA6-57A8101B50ED"), ProgIdAttribute("CASTesterAddIn11.Connect")> _
    Public Class Connect
        Implements IDTExtensibility2
        Implements IDTCommandTarget
        ''' <summary>
        ''' Shared so the Shared helper members can reach the IDE without a Connect instance. It is
        ''' Nothing until OnConnection runs, and every helper that reads it fails before then.
        ''' </summary>
        Private Shared _applicationObject As DTE
        Private _addInInstance As AddIn
        ''' <summary>
        ''' Set only when OnConnection creates the command. For other connect modes, or when
        ''' AddNamedCommand throws, it stays Nothing, and OnDisconnection then deletes nothing.
        ''' </summary>
        Private _commandCAS As Command


        Public Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
        End Sub

        ''' <summary>
        ''' Assigning this WithEvents field attaches the Handles methods below, and holding the
        ''' events object in a field keeps those handlers attached. Setting it to Nothing detaches
        ''' them.
        ''' </summary>
        Public WithEvents solutionEvents As EnvDTE.SolutionEvents

        Public Overloads Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility2.OnAddInsUpdate
        End Sub


        Public Overloads Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility2.OnStartupComplete
        End Sub

        Public Overloads Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, _
                                             ByRef custom As System.Array) Implements _
                                                       IDTExtensibility2.OnDisconnection

            ' Detaches the project event handlers before the command is removed.
            solutionEvents = Nothing
            If _commandCAS IsNot Nothing Then
                Try
                    ' Removes the named command from the IDE. A failure is reported to the user
                    ' and not rethrown, so disconnection still completes.
                    _commandCAS.Delete()
                Catch ex As Exception
                    MsgBox("Error in Disconnect: " & ex.Message, MsgBoxStyle.Critical, "CAS/Tester Launcher")
                End Try
            End If
        End Sub


        ''' <summary>
        ''' One launcher dialog per process. Exec tests it for Nothing to choose between creating a
        ''' dialog and reactivating the existing one.
        ''' </summary>
        Private Shared CASTesterUIDlg As CASTesterUI.CASTesterLauncher


        Public Overloads Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, _
                                          ByVal addInInst As Object, _
                                          ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection

            _applicationObject = CType(application, DTE)
            _addInInstance = CType(addInInst, AddIn)

            Dim Events As EnvDTE.Events
            Events = _applicationObject.Events
            ' Assigning the WithEvents field here is what starts ProjectAdded and ProjectRenamed
            ' delivery.
            solutionEvents = Events.SolutionEvents

            ' The command is created only for startup and after-startup connections; other connect
            ' modes just store the IDE objects and hook events.
            If connectMode = Extensibility.ext_ConnectMode.ext_cm_AfterStartup Or _
               connectMode = Extensibility.ext_ConnectMode.ext_cm_Startup Then
                Dim objAddIn As AddIn = CType(addInInst, AddIn)
                Try
                    ' True marks the bitmap argument as a built-in Office icon id (0 here),
                    ' Nothing gives no context GUIDs, and the two status flags are distinct bits,
                    ' so "+" gives the same value as "Or". The control is added at position 1 of
                    ' the Tools bar. An exception from either call is shown in a message box and
                    ' the add-in stays loaded.
                    _commandCAS = _
                        _applicationObject.Commands.AddNamedCommand( _
                            objAddIn, _
                            AddInName, _
                            AppTitle, _
                            "Launches the Addin for CAS/Tester", _
                            True, 0, Nothing, _
                            vsCommandStatus.vsCommandStatusSupported + _
                            vsCommandStatus.vsCommandStatusEnabled)

                    ''Add to the Tools menu
                    _commandCAS.AddControl( _
                        CType(_applicationObject.CommandBars, Microsoft.Office.Core.CommandBars).Item("Tools"), 1)
                Catch ex As Exception
                    MsgBox("Error in placing Addin for CAS/Tester: " & vbCrLf & ex.Message)
                End Try
            End If
        End Sub


        Public Sub Exec(ByVal cmdName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, _
                        ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec

            ' Handled is set True only when a new dialog is created; the reactivation path leaves
            ' it False.
            handled = False
            ' Only the default execute option of this add-in's own command is acted on; any other
            ' command name or option falls through untouched.
            If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) AndAlso (cmdName = ExecuteCommandName) Then

                ' A dialog that is already open is restored from minimized if needed and brought
                ' forward, instead of being created a second time.
                If CASTesterUIDlg IsNot Nothing Then
                    'Typically this case of reenabling a CAS/Tester Form is when the UI Dialog has 
                    'been minimized.
                    If CASTesterUIDlg.WindowState = FormWindowState.Minimized Then
                        CASTesterUIDlg.WindowState = FormWindowState.Normal
                    End If
                    CASTesterUIDlg.Activate()
                Else
                    ' RunAsAddIn is set before Show, so the dialog has the flag from its first
                    ' display.
                    CASTesterUIDlg = New CASTesterUI.CASTesterLauncher
                    CASTesterUIDlg.RunAsAddIn = True
                    handled = True

                    _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindProperties).Activate()
                    ' Show is modeless, so Exec returns while the dialog stays open; the shared
                    ' field is what keeps track of it.
                    CASTesterUIDlg.Show()

                End If
            End If

        End Sub


        Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As vsCommandStatusTextWanted, _
                               ByRef statusOption As vsCommandStatus, _
                               ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus

            ' Answers only status queries. When name or status text is requested, statusOption is
            ' left as the caller passed it.
            If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                If cmdName = ExecuteCommandName Then
                    statusOption = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Else
                    ' Any other command name is reported unsupported, so the IDE does not treat
                    ' this add-in as handling it.
                    statusOption = vsCommandStatus.vsCommandStatusUnsupported
                End If
            End If

        End Sub


        ''' <summary>
        ''' Builds a list of output file paths, one for each top-level solution project that exposes
        ''' an OutputType property. For FullPath "C:\Src\App\", OutputPath "bin\Debug\" and
        ''' OutputFileName "App.dll", the entry is "C:\Src\App\bin\Debug\App.dll".
        ''' </summary>
        Public Shared Function EnumerateValidProjects() As ArrayList
            Dim aReturnList As New ArrayList
            Dim outputType As [Property]
            For Each project As EnvDTE.Project In _applicationObject.Solution.Projects
                Dim sOutputPath As String
                Dim sOutputFileName As String
                Dim sStartArguments As String
                'Check for sub-projects
                If project.FullName.Trim.Length > 0 Then
                    Dim projProperties As EnvDTE.Properties

                    projProperties = project.Properties

                    ' Properties.Item throws when the name is absent. The catch maps that to
                    ' Nothing so the project is left out, and it also resets outputType, so no
                    ' value carries over from the previous project.
                    Try
                        outputType = projProperties.Item("OutputType")
                    Catch ex As Exception
                        outputType = Nothing
                    End Try

                    If outputType IsNot Nothing Then
                        sOutputPath = project.ConfigurationManager.ActiveConfiguration.Properties.Item("OutputPath").Value.ToString
                        sOutputFileName = project.Properties.Item("OutputFileName").Value.ToString
                        ' IndexOf returns -1 when there is no colon and 0 when the colon comes
                        ' first; both are treated as relative. "C:\out\" has its colon at index 1
                        ' and is kept as an absolute path.
                        If sOutputPath.IndexOf(":") <= 0 Then
                            'Expected path is the relative path so we'll find out where the full path starts
                            Dim sFullPath As String = _
                               project.Properties.Item("FullPath").Value.ToString
                            sOutputPath = sFullPath & sOutputPath
                        End If
                        ' For an existing directory, DirectoryInfo.FullName resolves segments such
                        ' as "..", so "C:\Src\App\bin\..\out\" is listed as "C:\Src\App\out\" plus
                        ' the file name. Otherwise the combined text is used as it stands.
                        If System.IO.Directory.Exists(sOutputPath) Then
                            Dim oDirInfo As New DirectoryInfo(sOutputPath)
                            aReturnList.Add(oDirInfo.FullName & sOutputFileName)
                        Else
                            'Present in full path
                            aReturnList.Add(sOutputPath & sOutputFileName)
                        End If
                        sStartArguments = project.ConfigurationManager.ActiveConfiguration.Properties.Item("StartArguments").Value.ToString
                    End If
                End If
            Next
            Return aReturnList
        End Function 'EnumerateValidProjects

        ''' <summary>
        ''' Read by DisplayReportInIDE to choose between opening a new browser window and reusing
        ''' the default one; OpenReportInNewWindow is its public accessor.
        ''' </summary>
        Private Shared _useNewWindow As Boolean 'Shared to ensure we're dealing with one instance of this, even though it should not technically matter

        Shared Property OpenReportInNewWindow() As Boolean
            Get
                Return _useNewWindow
            End Get
            Set(ByVal Value As Boolean)
                _useNewWindow = Value
            End Set
        End Property


        ''' <summary>
        ''' If the named report is missing, the sibling with the other extension is tried.
        ''' "CasReport001.htm" falls back to "CasReport001.xml", and any other extension (".xml",
        ''' ".html") falls back to ".htm". The extension is lowercased first, so the extension test
        ''' ignores case. The message reports the name as passed.
        ''' </summary>
        Shared Sub DisplayReportInIDE(ByVal filename As String)
            ' Any exception, whether from building a FileInfo on a malformed name or from
            ' Navigate, is shown with its message and not rethrown.
            Try
                Dim fi As New FileInfo(filename)

                If fi.Exists Then
                    If _useNewWindow Then
                        _applicationObject.ItemOperations.Navigate(filename, vsNavigateOptions.vsNavigateOptionsNewWindow)
                    Else
                        _applicationObject.ItemOperations.Navigate(filename, vsNavigateOptions.vsNavigateOptionsDefault)
                    End If
                Else
                    Dim HTMLFName As String = filename

                    If Path.GetExtension(HTMLFName).ToLower = HtmlExtension Then
                        HTMLFName = Path.ChangeExtension(HTMLFName, ".xml")
                    Else
                        HTMLFName = Path.ChangeExtension(HTMLFName, ".htm")
                    End If

                    ' Only one alternate name is tried; if it is also missing, the user sees the
                    ' originally requested name.
                    fi = New FileInfo(HTMLFName)

                    If fi.Exists Then
                        If _useNewWindow Then
                            _applicationObject.ItemOperations.Navigate(HTMLFName, vsNavigateOptions.vsNavigateOptionsNewWindow)
                        Else
                            _applicationObject.ItemOperations.Navigate(HTMLFName, vsNavigateOptions.vsNavigateOptionsDefault)
                        End If
                    Else

                        MsgBox("Could not open report file " & filename, MsgBoxStyle.OkOnly, "Report file missing")
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error opening file")
            End Try
        End Sub

        ''' <summary>
        ''' Activates the first suitable tool window, in this order: Properties, Output, Solution
        ''' Explorer, Command, Class View, Dynamic Help. Properties is activated whenever Item
        ''' returns it, while each later window must also be Visible. For example, with Output
        ''' hidden and Solution Explorer visible, Solution Explorer is activated. If none qualifies,
        ''' nothing is activated.
        ''' </summary>
        Shared Sub ActiveOtherWindow()
            Dim objWindow As Window = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindProperties)
            If objWindow Is Nothing Then
                objWindow = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                If objWindow Is Nothing OrElse Not objWindow.Visible Then
                    objWindow = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer)
                    If objWindow Is Nothing OrElse Not objWindow.Visible Then
                        objWindow = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow)
                        If objWindow IsNot Nothing AndAlso objWindow.Visible Then
                            objWindow.Activate()
                        Else
                            objWindow = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindClassView)
                            If objWindow IsNot Nothing AndAlso objWindow.Visible Then
                                objWindow.Activate()
                            Else
                                objWindow = _applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindDynamicHelp)
                                If objWindow IsNot Nothing AndAlso objWindow.Visible Then
                                    objWindow.Activate()
                                End If
                            End If
                        End If
                    Else
                        objWindow.Activate()
                    End If
                Else
                    objWindow.Activate()
                End If
            Else
                objWindow.Activate()
            End If

        End Sub

        ''' <summary>
        ''' Once cleared, the next Exec creates a new dialog instead of trying to reactivate a
        ''' closed form.
        ''' </summary>
        Shared Sub AddInFormClosing()
            CASTesterUIDlg = Nothing 'Release the allocated dialog
        End Sub

        ''' <summary>
        ''' Exposes the IDE main window handle as an Integer, converted with ToInt32. It reads
        ''' _applicationObject, so it is usable only after OnConnection.
        ''' </summary>
        Shared ReadOnly Property IDEWindow() As Integer
            Get
                Return _applicationObject.MainWindow.HWnd.ToInt32
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the dialog only while one is open; with no dialog, project events have no
        ''' effect.
        ''' </summary>
        Private Sub InitAssemblyList()
            If CASTesterUIDlg IsNot Nothing Then
                CASTesterUIDlg.InitAssemblyList()
            End If
        End Sub

        ''' <summary>
        ''' Adding or renaming a project can change the available outputs, so the open dialog
        ''' rebuilds its assembly list.
        ''' </summary>
        Private Sub solutionEvents_ProjectAdded(ByVal Project As EnvDTE.Project) Handles solutionEvents.ProjectAdded
            InitAssemblyList()
        End Sub

        Private Sub solutionEvents_ProjectRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String) Handles solutionEvents.ProjectRenamed
            InitAssemblyList()

        End Sub

    End Class
