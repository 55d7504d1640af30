' Stand-in for Visual Studio's part as an add-in host (see Ide.vb): loads an add-in assembly into
' a stand-in IDE whose solution holds the project folders given, connects it, runs its Tools
' command as the menu would, keeps the windows running while the add-in's window is open, then
' disconnects it.
' Usage: StandInIde.exe <add-in assembly> [<project folder>...]
Option Strict On

Imports System.Reflection

''' <summary>
''' The host's part for one add-in.
''' </summary>
Public Module HostExample

    ''' <summary>
    ''' Connects the add-in, runs its commands, waits while its window is open, disconnects it.
    ''' </summary>
    <STAThread()> _
    Public Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: StandInIde.exe <add-in assembly> [<project folder>...]")
            Return 2
        End If
        Dim ide As New Ide(args.Skip(1))
        Dim connectObject As Extensibility.IDTExtensibility2 = Nothing
        ConnectAddIn(ide, args(0), connectObject)
        For Each name As String In ide.CommandNames
            Console.WriteLine("Tools menu: {0} ({1})", String.Join(", ", ide.ToolsMenu), name)
            Console.WriteLine("Exec {0}: {1}", name, RunCommand(connectObject, name))
        Next
        ' The add-in's window is the form shown: its closing ends the message loop.
        Dim addInWindow As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible)
        If addInWindow IsNot Nothing Then Application.Run(New ApplicationContext(addInWindow))
        Disconnect(ide, connectObject)
        Return 0
    End Function

    ''' <summary>
    ''' Loads the add-in assembly, creates its Connect class (the one with a ProgId that
    ''' implements IDTExtensibility2) and connects it as after the IDE's start-up. Returns the
    ''' AddIn the IDE holds for it.
    ''' </summary>
    Public Function ConnectAddIn(ByVal ide As Ide, ByVal assemblyPath As String, ByRef connectObject As Extensibility.IDTExtensibility2) As EnvDTE.AddIn
        Dim addInType As Type = Assembly.LoadFrom(assemblyPath).GetTypes().First(Function(t) GetType(Extensibility.IDTExtensibility2).IsAssignableFrom(t) AndAlso t.IsDefined(GetType(Runtime.InteropServices.ProgIdAttribute), False))
        Dim progId As String = DirectCast(addInType.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False)(0), Runtime.InteropServices.ProgIdAttribute).Value
        connectObject = DirectCast(Activator.CreateInstance(addInType), Extensibility.IDTExtensibility2)
        Dim addIn As EnvDTE.AddIn = ide.CreateAddIn(progId)
        Dim custom As Array = New Object() {}
        connectObject.OnConnection(ide.DTE, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, addIn, custom)
        Return addIn
    End Function

    ''' <summary>
    ''' What the Tools menu does with a command: asks QueryStatus, and Execs it when enabled.
    ''' Returns the Exec's handled flag (False when not enabled).
    ''' </summary>
    Public Function RunCommand(ByVal connectObject As Extensibility.IDTExtensibility2, ByVal commandName As String) As Boolean
        Dim target As EnvDTE.IDTCommandTarget = DirectCast(connectObject, EnvDTE.IDTCommandTarget)
        Dim status As EnvDTE.vsCommandStatus = EnvDTE.vsCommandStatus.vsCommandStatusUnsupported
        target.QueryStatus(commandName, EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Dim handled As Boolean = False
        If (status And EnvDTE.vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
            target.Exec(commandName, EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
        End If
        Return handled
    End Function

    ''' <summary>
    ''' Disconnects the add-in as when the IDE shuts down.
    ''' </summary>
    Public Sub Disconnect(ByVal ide As Ide, ByVal connectObject As Extensibility.IDTExtensibility2)
        Dim custom As Array = New Object() {}
        connectObject.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Console.WriteLine("Disconnected; commands left: {0}", ide.CommandNames.Count)
    End Sub

End Module
