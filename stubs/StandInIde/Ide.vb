' Stand-in for Visual Studio (the add-in host's automation model, EnvDTE.DTE), since Visual Studio
' does not run here: a solution described from the project folders given to it, the named
' commands and the Tools command bar, tool windows, solution events and the IDE's browser
' (ItemOperations.Navigate, which records what it opens). Each object reaches the add-in as the
' real EnvDTE interface through DteProxy.
Option Strict On

Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' One running stand-in IDE and its solution.
''' </summary>
Public Class Ide
    Private ReadOnly m_Projects As New List(Of EnvDTE.Project)
    Private ReadOnly m_Commands As New List(Of EnvDTE.Command)
    Private ReadOnly m_Windows As New Dictionary(Of String, EnvDTE.Window)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Navigated As New List(Of String)
    Private ReadOnly m_Tools As New CommandBarObject("Tools")
    Private ReadOnly m_SolutionEvents As EnvDTE.SolutionEvents = DteProxy.Wrap(Of EnvDTE.SolutionEvents)(New Object)
    Private ReadOnly m_Dte As EnvDTE.DTE
    Private m_MainForm As Form

    ''' <summary>
    ''' An IDE with a solution made of the projects in these folders, in this order.
    ''' </summary>
    Public Sub New(ByVal projectFolders As IEnumerable(Of String))
        For Each folder As String In projectFolders
            m_Projects.Add(DteProxy.Wrap(Of EnvDTE.Project)(New ProjectObject(folder)))
        Next
        m_Dte = DteProxy.Wrap(Of EnvDTE.DTE)(New DteObject(Me))
    End Sub

    ''' <summary>
    ''' The automation object handed to an add-in's OnConnection.
    ''' </summary>
    Public ReadOnly Property DTE() As EnvDTE.DTE
        Get
            Return m_Dte
        End Get
    End Property

    ''' <summary>
    ''' The AddIn object for an add-in's Connect instance, registered under progId.
    ''' </summary>
    Public Function CreateAddIn(ByVal progId As String) As EnvDTE.AddIn
        Return DteProxy.Wrap(Of EnvDTE.AddIn)(New AddInObject(progId))
    End Function

    ''' <summary>
    ''' Adds the project in folder to the solution and raises SolutionEvents.ProjectAdded.
    ''' </summary>
    Public Function AddProject(ByVal folder As String) As EnvDTE.Project
        Dim project As EnvDTE.Project = DteProxy.Wrap(Of EnvDTE.Project)(New ProjectObject(folder))
        m_Projects.Add(project)
        DteProxy.ProxyOf(m_SolutionEvents).Raise("ProjectAdded", project)
        Return project
    End Function

    ''' <summary>
    ''' Removes a project from the solution and raises SolutionEvents.ProjectRemoved.
    ''' </summary>
    Public Sub RemoveProject(ByVal project As EnvDTE.Project)
        m_Projects.RemoveAll(Function(p) p Is project)
        DteProxy.ProxyOf(m_SolutionEvents).Raise("ProjectRemoved", project)
    End Sub

    ''' <summary>
    ''' Renames a project (its name and project file name) and raises SolutionEvents.ProjectRenamed
    ''' with the old name.
    ''' </summary>
    Public Sub RenameProject(ByVal project As EnvDTE.Project, ByVal newName As String)
        Dim target As ProjectObject = DirectCast(DteProxy.TargetOf(project), ProjectObject)
        Dim oldName As String = target.Name
        target.Name = newName
        If target.FullName.Length > 0 Then target.FullName = Path.Combine(Path.GetDirectoryName(target.FullName), newName & Path.GetExtension(target.FullName))
        DteProxy.ProxyOf(m_SolutionEvents).Raise("ProjectRenamed", project, oldName)
    End Sub

    ''' <summary>
    ''' The full names of the named commands the add-ins have added and not deleted.
    ''' </summary>
    Public ReadOnly Property CommandNames() As List(Of String)
        Get
            Return m_Commands.ConvertAll(Function(c) c.Name)
        End Get
    End Property

    ''' <summary>
    ''' The button texts on the Tools command bar, in order.
    ''' </summary>
    Public ReadOnly Property ToolsMenu() As List(Of String)
        Get
            Return m_Tools.Controls
        End Get
    End Property

    ''' <summary>
    ''' Every file or URL opened through ItemOperations.Navigate, in order.
    ''' </summary>
    Public ReadOnly Property Navigated() As List(Of String)
        Get
            Return m_Navigated
        End Get
    End Property

#Region "The objects behind the EnvDTE interfaces"

    Private Class DteObject
        Private ReadOnly m_Ide As Ide
        Private ReadOnly m_Solution As EnvDTE.Solution
        Private ReadOnly m_Events As EnvDTE.Events
        Private ReadOnly m_Commands As EnvDTE.Commands
        Private ReadOnly m_CommandBars As Microsoft.Office.Core.CommandBars
        Private ReadOnly m_Windows As EnvDTE.Windows
        Private ReadOnly m_ItemOperations As EnvDTE.ItemOperations

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
            m_Solution = DteProxy.Wrap(Of EnvDTE.Solution)(New SolutionObject(ide))
            m_Events = DteProxy.Wrap(Of EnvDTE.Events)(New EventsObject(ide))
            m_Commands = DteProxy.Wrap(Of EnvDTE.Commands)(New CommandsObject(ide))
            m_CommandBars = DteProxy.Wrap(Of Microsoft.Office.Core.CommandBars)(New CommandBarsObject(ide))
            m_Windows = DteProxy.Wrap(Of EnvDTE.Windows)(New WindowsObject(ide))
            m_ItemOperations = DteProxy.Wrap(Of EnvDTE.ItemOperations)(New ItemOperationsObject(ide))
        End Sub

        Public ReadOnly Property Solution() As EnvDTE.Solution
            Get
                Return m_Solution
            End Get
        End Property

        Public ReadOnly Property Events() As EnvDTE.Events
            Get
                Return m_Events
            End Get
        End Property

        Public ReadOnly Property Commands() As EnvDTE.Commands
            Get
                Return m_Commands
            End Get
        End Property

        Public ReadOnly Property CommandBars() As Object
            Get
                Return m_CommandBars
            End Get
        End Property

        Public ReadOnly Property Windows() As EnvDTE.Windows
            Get
                Return m_Windows
            End Get
        End Property

        Public ReadOnly Property ItemOperations() As EnvDTE.ItemOperations
            Get
                Return m_ItemOperations
            End Get
        End Property

        ''' <summary>
        ''' The IDE's main window: a plain form, created when first asked for.
        ''' </summary>
        Public ReadOnly Property MainWindow() As EnvDTE.Window
            Get
                If m_Ide.m_MainForm Is Nothing Then m_Ide.m_MainForm = New Form With {.Text = "Stand-in IDE"}
                Return DteProxy.Wrap(Of EnvDTE.Window)(New WindowObject(m_Ide.m_MainForm.Handle))
            End Get
        End Property
    End Class

    Private Class SolutionObject
        Private ReadOnly m_Projects As EnvDTE.Projects

        Public Sub New(ByVal ide As Ide)
            m_Projects = DteProxy.Wrap(Of EnvDTE.Projects)(New ProjectsObject(ide))
        End Sub

        Public ReadOnly Property Projects() As EnvDTE.Projects
            Get
                Return m_Projects
            End Get
        End Property
    End Class

    Private Class ProjectsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        Public Function GetEnumerator() As IEnumerator
            Return m_Ide.m_Projects.ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A project read from the project file (*.vbproj, *.csproj) in its folder: OutputType (as
    ''' Visual Studio numbers it: 0 Windows exe, 1 console exe, 2 library), OutputFileName
    ''' (AssemblyName, or the file's name, plus .exe or .dll), FullPath (the folder, ending in a
    ''' separator); the active configuration's OutputPath (relative, default bin\Debug\) and
    ''' StartArguments. A folder without a project file gives a project with no file name and no
    ''' properties, as Visual Studio's Miscellaneous Files project has.
    ''' </summary>
    Private Class ProjectObject
        Public Property Name As String
        Public Property FullName As String
        Private ReadOnly m_Properties As New Dictionary(Of String, Object)
        Private ReadOnly m_ConfigurationProperties As New Dictionary(Of String, Object)

        Public Sub New(ByVal folder As String)
            Dim dir As New DirectoryInfo(folder)
            Dim files() As FileInfo = dir.GetFiles("*.??proj")
            Name = dir.Name
            FullName = ""
            If files.Length = 0 Then Return
            Dim doc As XDocument = XDocument.Load(files(0).FullName)
            Name = Path.GetFileNameWithoutExtension(files(0).Name)
            FullName = files(0).FullName
            Dim outputType As String = Setting(doc, "OutputType", "Library")
            m_Properties("OutputType") = Array.IndexOf(New String() {"winexe", "exe", "library"}, outputType.ToLowerInvariant())
            m_Properties("OutputFileName") = Setting(doc, "AssemblyName", Name) & If(outputType.ToLowerInvariant() = "library", ".dll", ".exe")
            m_Properties("FullPath") = dir.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            m_ConfigurationProperties("OutputPath") = Setting(doc, "OutputPath", "bin\Debug\").Replace("\"c, Path.DirectorySeparatorChar)
            m_ConfigurationProperties("StartArguments") = Setting(doc, "StartArguments", "")
        End Sub

        Private Shared Function Setting(ByVal doc As XDocument, ByVal name As String, ByVal [default] As String) As String
            For Each element As XElement In doc.Descendants()
                If element.Name.LocalName = name Then Return element.Value
            Next
            Return [default]
        End Function

        Public ReadOnly Property Properties() As EnvDTE.Properties
            Get
                Return DteProxy.Wrap(Of EnvDTE.Properties)(New PropertiesObject(m_Properties))
            End Get
        End Property

        Public ReadOnly Property ConfigurationManager() As EnvDTE.ConfigurationManager
            Get
                Return DteProxy.Wrap(Of EnvDTE.ConfigurationManager)(New ConfigurationManagerObject(m_ConfigurationProperties))
            End Get
        End Property
    End Class

    Private Class ConfigurationManagerObject
        Private ReadOnly m_Properties As Dictionary(Of String, Object)

        Public Sub New(ByVal properties As Dictionary(Of String, Object))
            m_Properties = properties
        End Sub

        Public ReadOnly Property ActiveConfiguration() As EnvDTE.Configuration
            Get
                Return DteProxy.Wrap(Of EnvDTE.Configuration)(Me)
            End Get
        End Property

        ''' <summary>
        ''' The active configuration's properties (this object also stands for the configuration).
        ''' </summary>
        Public ReadOnly Property Properties() As EnvDTE.Properties
            Get
                Return DteProxy.Wrap(Of EnvDTE.Properties)(New PropertiesObject(m_Properties))
            End Get
        End Property
    End Class

    Private Class PropertiesObject
        Private ReadOnly m_Values As Dictionary(Of String, Object)

        Public Sub New(ByVal values As Dictionary(Of String, Object))
            m_Values = values
        End Sub

        ''' <summary>
        ''' The property with this name; an unknown name throws, as Visual Studio does.
        ''' </summary>
        Public Function Item(ByVal index As Object) As EnvDTE.Property
            Dim name As String = CStr(index)
            If Not m_Values.ContainsKey(name) Then Throw New ArgumentException("No property " & name)
            Return DteProxy.Wrap(Of EnvDTE.Property)(New PropertyObject(m_Values, name))
        End Function
    End Class

    Private Class PropertyObject
        Private ReadOnly m_Values As Dictionary(Of String, Object)

        Public Sub New(ByVal values As Dictionary(Of String, Object), ByVal name As String)
            m_Values = values
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Value() As Object
            Get
                Return m_Values(Name)
            End Get
        End Property
    End Class

    Private Class EventsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        Public ReadOnly Property SolutionEvents() As EnvDTE.SolutionEvents
            Get
                Return m_Ide.m_SolutionEvents
            End Get
        End Property
    End Class

    Private Class AddInObject
        Public Sub New(ByVal progId As String)
            Me.ProgID = progId
        End Sub

        Public ReadOnly Property ProgID As String
    End Class

    Private Class CommandsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        ''' <summary>
        ''' Adds the command ProgID.name of the add-in; a name already added throws, as in Visual
        ''' Studio, until the command is deleted.
        ''' </summary>
        Public Function AddNamedCommand(ByVal addIn As EnvDTE.AddIn, ByVal name As String, ByVal buttonText As String, ByVal tooltip As String, ByVal msoButton As Boolean, ByVal bitmap As Integer, ByVal contextUIGUIDs As Object(), ByVal disabledFlags As Integer) As EnvDTE.Command
            Dim fullName As String = addIn.ProgID & "." & name
            If m_Ide.CommandNames.Contains(fullName) Then Throw New ArgumentException("Command " & fullName & " already exists")
            Dim command As EnvDTE.Command = DteProxy.Wrap(Of EnvDTE.Command)(New CommandObject(m_Ide, fullName, buttonText))
            m_Ide.m_Commands.Add(command)
            Return command
        End Function
    End Class

    Private Class CommandObject
        Private ReadOnly m_Ide As Ide
        Private ReadOnly m_ButtonText As String

        Public Sub New(ByVal ide As Ide, ByVal name As String, ByVal buttonText As String)
            m_Ide = ide
            Me.Name = name
            m_ButtonText = buttonText
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>
        ''' Places the command's button on a command bar at position (1 = first).
        ''' </summary>
        Public Function AddControl(ByVal owner As Object, ByVal position As Integer) As Object
            Dim bar As CommandBarObject = DirectCast(DteProxy.TargetOf(owner), CommandBarObject)
            bar.Controls.Insert(Math.Min(Math.Max(position - 1, 0), bar.Controls.Count), m_ButtonText)
            Return Nothing
        End Function

        ''' <summary>
        ''' Removes the command and its button.
        ''' </summary>
        Public Sub Delete()
            m_Ide.m_Commands.RemoveAll(Function(c) c.Name = Name)
            m_Ide.m_Tools.Controls.Remove(m_ButtonText)
        End Sub
    End Class

    Private Class CommandBarsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        ''' <summary>
        ''' The command bar of this name: the stand-in has the Tools menu only.
        ''' </summary>
        Public ReadOnly Property Item(ByVal index As Object) As Microsoft.Office.Core.CommandBar
            Get
                If Not String.Equals(CStr(index), m_Ide.m_Tools.Name, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("No command bar " & CStr(index))
                Return DteProxy.Wrap(Of Microsoft.Office.Core.CommandBar)(m_Ide.m_Tools)
            End Get
        End Property
    End Class

    Private Class CommandBarObject
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Controls As New List(Of String)
    End Class

    Private Class WindowsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        ''' <summary>
        ''' The tool window of this kind (a GUID string), opened when first asked for.
        ''' </summary>
        Public Function Item(ByVal index As Object) As EnvDTE.Window
            Dim kind As String = CStr(index)
            If Not m_Ide.m_Windows.ContainsKey(kind) Then m_Ide.m_Windows(kind) = DteProxy.Wrap(Of EnvDTE.Window)(New WindowObject(IntPtr.Zero))
            Return m_Ide.m_Windows(kind)
        End Function
    End Class

    Private Class WindowObject
        Public Sub New(ByVal handle As IntPtr)
            HWnd = handle
        End Sub

        Public ReadOnly Property HWnd As IntPtr
        Public ReadOnly Property Visible As Boolean = True

        ''' <summary>
        ''' The stand-in's tool windows are not drawn, so there is nothing to bring forward.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Private Class ItemOperationsObject
        Private ReadOnly m_Ide As Ide

        Public Sub New(ByVal ide As Ide)
            m_Ide = ide
        End Sub

        ''' <summary>
        ''' Opens a file or URL in the IDE's browser: the stand-in records and prints it.
        ''' </summary>
        Public Function Navigate(ByVal url As String, ByVal options As EnvDTE.vsNavigateOptions) As EnvDTE.Window
            m_Ide.m_Navigated.Add(url)
            Console.WriteLine("Navigate ({0}): {1}", options, url)
            Return DteProxy.Wrap(Of EnvDTE.Window)(New WindowObject(IntPtr.Zero))
        End Function
    End Class

#End Region

End Class
