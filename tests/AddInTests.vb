Option Strict On

''' <summary>
''' The Visual Studio add-ins, 001 (CASTesterAddIn) and 007 (CASTesterAddIn11), loaded from
''' bin/CASTester/ and driven through the stand-in IDE (stubs/StandInIde) as Visual Studio drives
''' them: OnConnection, the Tools command's QueryStatus and Exec, solution events, OnDisconnection.
''' </summary>
<Collection("CASTesterLauncher")> _
Public Class AddInTests

    ''' <summary>
    ''' Found once, when the class is first used, and shared by every test: the folder holding
    ''' CASTester.slnx, from which the add-in dlls and the examples are reached.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()

    Private Shared Function FindRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test binary's folder one parent at a time; if no ancestor holds
        ' CASTester.slnx, dir becomes Nothing and the next FullName throws, so these tests need to
        ' run from inside the repository tree.
        While Not File.Exists(Path.Combine(dir.FullName, "CASTester.slnx"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    ''' <summary>A new folder holding the project file of the Windows program name.</summary>
    Private Shared Function ProjectFolder(ByVal name As String) As String
        ' The random parent folder keeps each call apart, so several tests can reuse a project
        ' name, and the returned folder is named after the project, which Output relies on: for
        ' App1 it ends in addin-<guid>/App1.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "addin-" & Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(folder)
        ' The project file carries only an OutputType; WinExe matches the .exe path that Output
        ' builds.
        File.WriteAllText(Path.Combine(folder, name & ".vbproj"), "<Project><PropertyGroup><OutputType>WinExe</OutputType></PropertyGroup></Project>")
        Return folder
    End Function

    ''' <summary>Where the IDE says the project in folder builds to.</summary>
    Private Shared Function Output(ByVal folder As String) As String
        ' Derived only from the folder name: /tmp/addin-x/App1 gives
        ' /tmp/addin-x/App1/bin/Debug/App1.exe, so renaming the project in the IDE leaves this
        ' path unchanged.
        Return Path.Combine(folder, "bin", "Debug", Path.GetFileName(folder) & ".exe")
    End Function

    ''' <summary>One add-in connected to a stand-in IDE; Dispose closes its launcher and disconnects.</summary>
    Private Class Session
        Implements IDisposable
        Public ReadOnly Ide As StandInIde.Ide
        Public ReadOnly Connect As Extensibility.IDTExtensibility2
        Public ReadOnly Command As String

        Public Sub New(ByVal addIn As String, ByVal ParamArray folders() As String)
            Ide = New StandInIde.Ide(folders)
            Dim connectObject As Extensibility.IDTExtensibility2 = Nothing
            ' The connected add-in object comes back through the ByRef argument, not as a return
            ' value.
            StandInIde.HostExample.ConnectAddIn(Ide, Path.Combine(Root, "bin", "CASTester", addIn & ".dll"), connectObject)
            Connect = connectObject
            ' Single throws unless the add-in registered exactly one command with the IDE, so a
            ' second or missing command fails every test at construction.
            Command = Ide.CommandNames.Single()
        End Sub

        Public Function Exec() As Boolean
            Return StandInIde.HostExample.RunCommand(Connect, Command)
        End Function

        Public Function Launchers() As Form()
            ' Only launchers opened by the add-in count: forms are matched by full type name and
            ' by their RunAsAddIn property, read late bound through CallByName, so a launcher
            ' opened directly in this process is left out.
            Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().FullName = "CASTesterUI.CASTesterLauncher" AndAlso CBool(CallByName(f, "RunAsAddIn", CallType.Get))).ToArray()
        End Function

        ''' <summary>The launcher's assembly list.</summary>
        Public Function AssemblyList() As ComboBox
            ' Single requires exactly one open launcher; Find also searches nested controls, and
            ' indexing its empty result throws if the combo box is not there.
            Return DirectCast(Launchers().Single().Controls.Find("cboAssembly", True)(0), ComboBox)
        End Function

        Public Function Listed() As String()
            Return AssemblyList().Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToArray()
        End Function

        ''' <summary>A Shared member of the add-in's Connect, as the launcher calls it.</summary>
        Public Sub CallShared(ByVal name As String, ByVal ParamArray args() As Object)
            ' Invokes a Public Shared method by name on the add-in's Connect type, with no target
            ' instance, matching args to its parameters by reflection.
            Connect.GetType().InvokeMember(name, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static, Nothing, Nothing, args)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Launchers are closed before the add-in is disconnected, so no launcher opened by the
            ' add-in outlives the session.
            For Each launcher As Form In Launchers()
                launcher.Close()
            Next
            StandInIde.HostExample.Disconnect(Ide, Connect)
        End Sub
    End Class

    <Theory, InlineData("CASTesterAddIn"), InlineData("CASTesterAddIn11")>
    Public Sub ExecOpensOneLauncherListingTheSolutionOutputs(ByVal addIn As String)
        Dim app As String = ProjectFolder("App1")
        ' The parent of the Other project folder: it holds a project only in a subfolder, so
        ' nothing under it may be listed.
        Dim noProject As String = Path.GetDirectoryName(ProjectFolder("Other"))
        Using s As New Session(addIn, app, noProject)
            ' Connecting adds exactly one entry to the Tools menu.
            Assert.Equal(New String() {"CAS/Tester Launcher"}, s.Ide.ToolsMenu)
            ' These tests expect Exec to give True when it opens a new launcher and False when one
            ' is already open.
            Assert.True(s.Exec())
            Dim launcher As Form = s.Launchers().Single()
            Assert.Contains(Output(app), s.Listed())
            ' Checked by prefix, so the output of Other, which lies under noProject, is excluded
            ' as well.
            Assert.DoesNotContain(s.Listed(), Function(item) item.StartsWith(noProject & Path.DirectorySeparatorChar))

            ' A second Exec brings the same launcher forward, restored from minimized.
            launcher.WindowState = FormWindowState.Minimized
            Assert.False(s.Exec())
            Assert.Same(launcher, s.Launchers().Single())
            Assert.Equal(FormWindowState.Normal, launcher.WindowState)
        End Using
    End Sub

    ''' <summary>
    ''' Removal is exercised only for CASTesterAddIn.
    ''' </summary>
    <Theory>
    <InlineData("CASTesterAddIn", "added"), InlineData("CASTesterAddIn", "renamed"), InlineData("CASTesterAddIn", "removed")>
    <InlineData("CASTesterAddIn11", "added"), InlineData("CASTesterAddIn11", "renamed")>
    Public Sub SolutionEventsRefreshTheAssemblyList(ByVal addIn As String, ByVal change As String)
        Dim app As String = ProjectFolder("App1")
        Using s As New Session(addIn, app)
            s.Exec()
            Dim project As EnvDTE.Project = s.Ide.DTE.Solution.Projects.Cast(Of EnvDTE.Project)().Single()
            Select Case change
                Case "added"
                    Dim added As String = ProjectFolder("App2")
                    s.Ide.AddProject(added)
                    Assert.Contains(Output(added), s.Listed())
                Case "renamed"
                    ' Emptied first, so the entry found afterwards can only have been put back by
                    ' the rename event; the expected path is unchanged because Output depends on
                    ' the folder, not the project name.
                    s.AssemblyList().Items.Clear()
                    s.Ide.RenameProject(project, "Renamed")
                    Assert.Contains(Output(app), s.Listed())
                Case "removed"
                    s.Ide.RemoveProject(project)
                    Assert.DoesNotContain(Output(app), s.Listed())
            End Select
        End Using
    End Sub

    <Theory, InlineData("CASTesterAddIn"), InlineData("CASTesterAddIn11")>
    Public Sub RunOnASolutionOutputOpensTheReportInTheIde(ByVal addIn As String)
        ' CodeBase gives the build folder rather than a shadow copy; SampleDLL.dll and the demo
        ' installer are taken from there.
        Dim launcherFolder As String = Path.GetDirectoryName(New Uri(GetType(CASTesterUI.CASTesterLauncher).Assembly.CodeBase).LocalPath)
        Dim sample As String = ProjectFolder("SampleDLL")
        ' Overwrites the WinExe project file so the project's output is a dll, which the next
        ' lines put in place.
        File.WriteAllText(Path.Combine(sample, "SampleDLL.vbproj"), "<Project><PropertyGroup><OutputType>Library</OutputType></PropertyGroup></Project>")
        Dim dll As String = Path.Combine(sample, "bin", "Debug", "SampleDLL.dll")
        Directory.CreateDirectory(Path.GetDirectoryName(dll))
        File.Copy(Path.Combine(launcherFolder, "SampleDLL.dll"), dll)
        ' The product's demo licence, installed beside the launcher as a user does.
        Using installer As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(launcherFolder, "CASTesterDemoInstaller.exe") & """ internalinstall") With {.UseShellExecute = False})
            installer.WaitForExit()
        End Using
        Using s As New Session(addIn, sample)
            s.Exec()
            Dim launcher As Form = s.Launchers().Single()
            ' Selects the copied dll by its position in the list; IndexOf gives -1 if the add-in
            ' did not list it, which leaves nothing selected.
            s.AssemblyList().SelectedIndex = Array.IndexOf(s.Listed(), dll)
            DirectCast(launcher.Controls.Find("rdoScript", True)(0), RadioButton).Checked = True
            launcher.Controls.Find("cboTestScript", True)(0).Text = Path.Combine(Root, "examples", "SampleDLL.cs")
            DirectCast(launcher.Controls.Find("chkAllowAbort", True)(0), CheckBox).Checked = False
            ' A message box instead of the report is closed and fails the test.
            Dim messages As String = ""
            ' A Windows Forms timer ticks on this thread only while a message loop runs, such as a
            ' modal message box's own loop during the click; each tick records the box's private
            ' string fields and closes it so the click can return.
            Dim closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
                                            messages &= String.Join("|", box.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) CStr(fi.GetValue(box))))
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            DirectCast(launcher.Controls.Find("btnRun", True)(0), Button).PerformClick()
            closer.Stop()
            Assert.Equal("", messages)
            ' The report opened in the IDE is CasReport001.htm beside the dll; backslashes in the
            ' recorded path are turned into this platform's separator before comparing.
            Assert.Equal(Path.Combine(Path.GetDirectoryName(dll), "CasReport001.htm"), s.Ide.Navigated.Single().Replace("\", Path.DirectorySeparatorChar))
        End Using
    End Sub

    <Theory, InlineData("CASTesterAddIn"), InlineData("CASTesterAddIn11")>
    Public Sub ReportsOpenInTheIdeFallingBackToTheOtherExtension(ByVal addIn As String)
        Dim folder As String = ProjectFolder("Reports")
        ' Only the other extension exists for each report, so each call must fall back: 001.htm to
        ' 001.xml, and 002.XML, despite its upper case, to 002.htm.
        File.WriteAllText(Path.Combine(folder, "CasReport001.xml"), "<CASTester/>")
        File.WriteAllText(Path.Combine(folder, "CasReport002.htm"), "<html/>")
        ' No project folders are needed, since DisplayReportInIDE is called directly rather than
        ' through a launcher.
        Using s As New Session(addIn)
            s.CallShared("DisplayReportInIDE", Path.Combine(folder, "CasReport001.htm"))
            s.CallShared("DisplayReportInIDE", Path.Combine(folder, "CasReport002.XML"))
            Assert.Equal(New String() {Path.Combine(folder, "CasReport001.xml"), Path.Combine(folder, "CasReport002.htm")}, s.Ide.Navigated)
        End Using
    End Sub

    <Theory, InlineData("CASTesterAddIn"), InlineData("CASTesterAddIn11")>
    Public Sub ClosingTheLauncherAndDisconnectingDeleteTheCommand(ByVal addIn As String)
        ' Not in a Using block, because the test disposes the session midway and then inspects its
        ' IDE.
        Dim s As New Session(addIn, ProjectFolder("App1"))
        s.Exec()
        s.Launchers().Single().Close()
        Assert.Empty(s.Launchers())
        ' With the first launcher closed, Exec opens a new one and gives True again; Dispose then
        ' closes it.
        Assert.True(s.Exec())
        s.Dispose()
        ' Disconnecting removes both the command and its Tools menu entry.
        Assert.Empty(s.Ide.CommandNames)
        Assert.Empty(s.Ide.ToolsMenu)
        ' The command can be added again by the next connection.
        Using again As New Session(addIn)
            ' A fresh IDE and connection register the command under the same name.
            Assert.Equal(s.Command, again.Command)
        End Using
    End Sub

    <Theory, InlineData("CASTesterAddIn"), InlineData("CASTesterAddIn11")>
    Public Sub OtherCommandsAreUnsupportedAndNotExecuted(ByVal addIn As String)
        Using s As New Session(addIn)
            Dim target As EnvDTE.IDTCommandTarget = DirectCast(s.Connect, EnvDTE.IDTCommandTarget)
            Dim status As EnvDTE.vsCommandStatus
            target.QueryStatus(s.Command, EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
            Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusSupported Or EnvDTE.vsCommandStatus.vsCommandStatusEnabled, status)
            ' A command name that is not the add-in's gets Unsupported, replacing the status left
            ' by the previous call.
            target.QueryStatus("Other.Connect.Other", EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
            Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusUnsupported, status)
            ' Set to True first, so the False below shows that Exec cleared it for the foreign
            ' command.
            Dim handled As Boolean = True
            target.Exec("Other.Connect.Other", EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
            Assert.False(handled)
            Assert.Empty(s.Launchers())
        End Using
    End Sub

End Class
