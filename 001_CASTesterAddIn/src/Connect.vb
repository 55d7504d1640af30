' Connects the CAS/Tester launcher to the IDE as an add-in. OnConnection keeps the DTE object,
' hooks solution events and, on startup, adds a named command to the Tools menu; Exec then either
' creates the single shared launcher form or brings the open one to the front. Shared helpers give
' that form IDE services: the output paths of the solution's projects, showing a report file in
' the IDE, moving focus to another tool window, and the main window handle. Those helpers read the
' shared DTE reference, so OnConnection must run before any of them. Clearing the shared launcher
' through AddInFormClosing lets the next Exec build a fresh form, and project add, remove and
' rename events ask an open launcher to reload its assembly list.
Option Strict On
Option Explicit On

Imports Extensibility
Imports EnvDTE
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Forms

#Region " Read me for Add-in installation and setup information. "
' When run, the Add-in wizard prepared the registry for the Add-in.
' At a later time, if the Add-in becomes unavailable for reasons such as:
'   1) You moved this project to a computer other than which is was originally created on.
'   2) You chose 'Yes' when presented with a message asking if you wish to remove the Add-in.
'   3) Registry corruption.
' you will need to re-register the Add-in by building the CASTesterAddIn Project 
' by right clicking the project in the Solution Explorer, then choosing install.
' Alternatively, you could execute the ReCreateCommands.reg file the Add-in Wizard generated in 
' the project directory, or run 'devenv /setup' from a command prompt.
#End Region
<GuidAttribute("44AA2FA8-800E-405E-A0A7-ACB1B0E8659F"), ProgIdAttribute("CASTesterAddIn.Connect")> Public Class Connect
    Implements Extensibility.IDTExtensibility2, IDTCommandTarget
    ''' <summary>
    ''' WithEvents lets the Handles clauses at the end of the class attach to this object; assigning
    ''' Nothing in OnDisconnection detaches them.
    ''' </summary>
    Public WithEvents solutionEvents As SolutionEvents

    ''' <summary>
    ''' Shared so the Shared helper members can reach the IDE; it is set only in OnConnection.
    ''' </summary>
    Private Shared applicationObject As DTE
    Private addInInstance As AddIn
    ''' <summary>
    ''' Created in OnConnection for startup connections and deleted again in OnDisconnection.
    ''' </summary>
    Private tsComand As Command

    ''' <summary>
    ''' At most one launcher form exists; Nothing means no form is open and Exec will create one.
    ''' </summary>
    Private Shared launcher As CASTesterUI.CASTesterLauncher
    ''' <summary>
    ''' Backing value for OpenReportInNewWindow, read by DisplayReportInIDE on each call.
    ''' </summary>
    Private Shared reportsInANewWindow As Boolean

    Public Sub New()

    End Sub

    Public Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    ''' <summary>
    ''' An error from deleting the command is shown in a message box and not rethrown, so
    ''' disconnection continues.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Me.solutionEvents = Nothing
        If tsComand Is Nothing = False Then
            Try
                tsComand.Delete()
            Catch ex As Exception
                MsgBox("Error in Disconnect: " + ex.Message, MsgBoxStyle.Critical, CASTesterAddIn.AppTitle)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The DTE and add-in objects are stored before anything else because the event hookup and
    ''' every helper depend on them; the command is only created when the add-in loads at or after
    ''' IDE startup, and other connect modes skip it.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection
        applicationObject = CType(application, DTE)
        addInInstance = CType(addInInst, AddIn)

        Me.solutionEvents = CType(applicationObject.Events.SolutionEvents, SolutionEvents)

        If connectMode = Extensibility.ext_ConnectMode.ext_cm_AfterStartup Or connectMode = Extensibility.ext_ConnectMode.ext_cm_Startup Then
            Dim i As AddIn = CType(addInInst, AddIn)
            Try
                ' Registered with the Supported and Enabled status flags added together; the IDE
                ' prefixes the short name "CASTesterAddIn" with the ProgID, giving the full name
                ' tested in Exec and QueryStatus.
                tsComand = applicationObject.Commands.AddNamedCommand(i, "CASTesterAddIn", CASTesterAddIn.AppTitle, "Launches the Addin for CAS/Tester", True, 0, Nothing, vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled)
                ' Places the command's control at position 1 of the Tools command bar, looked up
                ' by name in the Office CommandBars collection.
                tsComand.AddControl(CType(applicationObject.CommandBars, Microsoft.Office.Core.CommandBars)("Tools"), 1)
            Catch ex As Exception
                MsgBox("Error in placing Addin for CAS/Tester: " & vbCrLf & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts only on the default execute option and this add-in's command. handled is set True only
    ''' when a new form is created; the path that restores a minimized form and activates it leaves
    ''' handled False.
    ''' </summary>
    Public Sub Exec(ByVal cmdName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
        handled = False
        If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) Then
            If (cmdName = "CASTesterAddIn.Connect.CASTesterAddIn") Then
                If launcher Is Nothing = False Then
                    If launcher.WindowState = FormWindowState.Minimized Then launcher.WindowState = FormWindowState.Normal
                    launcher.Activate()
                Else
                    launcher = New CASTesterUI.CASTesterLauncher
                    launcher.RunAsAddIn = True 'Tell the winform it is run as an addin
                    handled = True
                    ' Moves IDE focus to the Properties window before the new form is shown.
                    applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindProperties).Activate() 'activate other window
                    launcher.Show()

                End If
            Else
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports the command as Enabled and Supported, and every other command as Unsupported; when
    ''' the IDE asks for status text, statusOption is left as passed in.
    ''' </summary>
    Public Sub QueryStatus(ByVal cmdName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef statusOption As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus
        If neededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
            If cmdName = "CASTesterAddIn.Connect.CASTesterAddIn" Then
                statusOption = CType(vsCommandStatus.vsCommandStatusEnabled + vsCommandStatus.vsCommandStatusSupported, vsCommandStatus)
            Else
                statusOption = vsCommandStatus.vsCommandStatusUnsupported
            End If
        End If
    End Sub

#Region "Helper Functions used by CAS/Tester add-in"

    ''' <summary>
    ''' Builds one output file path per project that has a file name and an OutputType property; a
    ''' project whose OutputType lookup throws is skipped. Example: OutputPath "bin\Debug\",
    ''' FullPath "C:\Proj\" and OutputFileName "App.dll" give "C:\Proj\bin\Debug\App.dll". The parts
    ''' are joined with no separator added, so the result depends on OutputPath and FullPath ending
    ''' in a backslash.
    ''' </summary>
    Public Shared Function EnumerateValidProjects() As ArrayList
        Dim oProj As EnvDTE.Project
        Dim oProp As EnvDTE.Property
        Dim sProjName As String
        Dim sOutPath As String
        Dim _projectList As New ArrayList
        Dim sFullPath As String
        Dim sStartArg As String

        For Each oProj In applicationObject.Solution.Projects
            'Only use projects with FileNames
            If oProj.FullName.Trim.Length > 0 Then
                'Only use projects with output type of assembly
                Dim oPropertys As EnvDTE.Properties
                oPropertys = oProj.Properties()
                Try
                    oProp = oPropertys.Item("OutputType")
                Catch ex As Exception
                    oProp = Nothing
                End Try

                If oProp Is Nothing = False Then
                    sOutPath = oProj.ConfigurationManager.ActiveConfiguration.Properties.Item("OutputPath").Value.ToString()
                    sProjName = oProj.Properties.Item("OutputFileName").Value.ToString()
                    ' "bin\Debug\" has no colon (IndexOf returns -1) and is prefixed with the
                    ' project folder; "C:\out\" has the colon at index 1 and is kept as is. A
                    ' colon at index 0 is also treated as relative.
                    If sOutPath.IndexOf(CASTesterAddIn.DriveSeparator) <= 0 Then
                        'Relative path, prefix it with the project's path.
                        sFullPath = oProj.Properties.Item("FullPath").Value.ToString()
                        sOutPath = sFullPath & sOutPath
                    End If

                    ' When the folder exists, DirectoryInfo.FullName gives its normalized absolute
                    ' form, for example with ".." segments resolved; otherwise the raw text is
                    ' used.
                    If System.IO.Directory.Exists(sOutPath) Then
                        'is a directory use the default name
                        Dim oDir As New DirectoryInfo(sOutPath)
                        _projectList.Add(oDir.FullName & sProjName)
                    Else
                        _projectList.Add(sOutPath & sProjName)
                    End If

                    sStartArg = oProj.ConfigurationManager.ActiveConfiguration.Properties.Item("StartArguments").Value.ToString()
                End If
            End If
        Next
        Return _projectList
    End Function

    Public Shared Property OpenReportInNewWindow() As Boolean
        Get
            Return reportsInANewWindow
        End Get
        Set(ByVal Value As Boolean)
            reportsInANewWindow = Value
        End Set
    End Property

    ''' <summary>
    ''' If the named file is missing, the other report extension is tried: a missing
    ''' "CasReport001.htm" leads to "CasReport001.xml", and any extension other than .htm (compared
    ''' in lower case) is swapped to .htm. The not-found message names the original file, and any
    ''' exception is shown in a message box instead of propagating.
    ''' </summary>
    Public Shared Sub DisplayReportInIDE(ByVal filename As String)

        Try
            Dim fi As New FileInfo(filename)
            If fi.Exists Then
                If reportsInANewWindow Then
                    applicationObject.ItemOperations.Navigate(filename, vsNavigateOptions.vsNavigateOptionsNewWindow)
                Else
                    applicationObject.ItemOperations.Navigate(filename, vsNavigateOptions.vsNavigateOptionsDefault)
                End If
            Else
                'see if it was changed to a different type. If so, try the other report extension.
                Dim newfilename As String = filename
                If System.IO.Path.GetExtension(newfilename).ToLower = CASTesterAddIn.HtmExtension Then
                    newfilename = System.IO.Path.ChangeExtension(newfilename, CASTesterAddIn.XmlExtension)
                Else
                    newfilename = System.IO.Path.ChangeExtension(newfilename, CASTesterAddIn.HtmExtension)
                End If
                fi = New FileInfo(newfilename)
                If fi.Exists Then
                    If reportsInANewWindow Then
                        applicationObject.ItemOperations.Navigate(newfilename, vsNavigateOptions.vsNavigateOptionsNewWindow)
                    Else
                        applicationObject.ItemOperations.Navigate(newfilename, vsNavigateOptions.vsNavigateOptionsDefault)
                    End If
                Else
                    MsgBox(CASTesterAddIn.OpenReportErrorPrefix & filename, MsgBoxStyle.OkOnly, CASTesterAddIn.ReportMissingTitle)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, CASTesterAddIn.OpenFileErrorTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Activates a window that is not the add-in, call when closing it.
    ''' </summary>
    Public Shared Sub ActiveOtherWindow()
        'Set focus to another window, depends on what the addin was closed from.
        Dim oWin As EnvDTE.Window
        ' Candidates are tried in order: Properties, Output, Solution Explorer, Command window,
        ' Class View, Dynamic Help.
        oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindProperties)
        ' The Properties window is activated whenever Item returns it, whether visible or not;
        ' each later candidate must be non-null and Visible, and if none qualifies no window is
        ' activated.
        If oWin Is Nothing Then
            oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
            If oWin Is Nothing OrElse oWin.Visible = False Then
                oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer)
                If oWin Is Nothing OrElse oWin.Visible = False Then
                    oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindCommandWindow)
                    If oWin Is Nothing = False AndAlso oWin.Visible Then
                        oWin.Activate()
                    Else
                        oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindClassView)
                        If oWin Is Nothing = False AndAlso oWin.Visible Then
                            oWin.Activate()
                        Else
                            oWin = applicationObject.Windows.Item(EnvDTE.Constants.vsWindowKindDynamicHelp)
                            If oWin Is Nothing = False AndAlso oWin.Visible Then
                                oWin.Activate()
                            End If
                        End If
                    End If
                Else
                    oWin.Activate()
                End If
            Else
                oWin.Activate()
            End If
        Else
            oWin.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Drops the shared reference so the next Exec creates a new launcher form instead of
    ''' activating the old one.
    ''' </summary>
    Public Shared Sub AddInFormClosing()
        launcher = Nothing
    End Sub

    Public Shared ReadOnly Property IDEWindow() As Integer
        Get
            ' Handle of the IDE's main window, converted from IntPtr to Integer.
            Return applicationObject.MainWindow.HWnd.ToInt32
        End Get
    End Property

#Region "called by solutionEvent code, which forces a refresh of the launcher's assembly list."

    ''' <summary>
    ''' Does nothing when no launcher form is open; otherwise the form reloads its assembly list,
    ''' which can be built from EnumerateValidProjects.
    ''' </summary>
    Private Sub RefreshAssemblyList()
        If launcher Is Nothing = False Then
            'solution has been opened, closed, project added or project removed. Refresh the assembly list.
            launcher.InitAssemblyList()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both ProjectAdded and ProjectRemoved; the project argument is not needed
    ''' because the whole list is rebuilt.
    ''' </summary>
    Private Sub OnProjectChanged(ByVal project As Project) Handles solutionEvents.ProjectAdded, solutionEvents.ProjectRemoved
        RefreshAssemblyList()
    End Sub

    Private Sub OnProjectRenamed(ByVal project As Project, ByVal oldName As String) Handles solutionEvents.ProjectRenamed
        RefreshAssemblyList()
    End Sub

#End Region
#End Region

End Class
