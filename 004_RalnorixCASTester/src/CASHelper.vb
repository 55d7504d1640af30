Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Policy
Imports System.Security.Permissions
Imports System.Threading

''' <summary>
''' Timer callbacks receive the helper interface itself, so periodic code can click, close or focus
''' windows and add notes without holding another reference. SetTimerDelegate and
''' SetAsyncTimerDelegate both take this delegate.
''' </summary>
Public Delegate Sub TimerCallbackDelegate(ByVal HelperFunctions As ICASUtility)

''' <summary>
''' Provides supporting CAS related functions for running test code.
''' </summary>
''' <remarks>This interface provides support functions for running a test
''' under modified security restraints. It provides methods for configuring
''' and manipulating the configured environment.
''' </remarks>
Public Interface ICASUtility
    ''' <summary>
    ''' Read-only here, so test code cannot switch the restriction mode through this property;
    ''' SetPermitOnly is the only member of this interface that configures it.
    ''' </summary>
    ReadOnly Property UsePermitOnly() As Boolean
    ''' <summary>
    ''' PermissionSet is a mutable type, so code holding the returned reference can call its
    ''' methods; BuildPermitOnlyPermissionSet is this interface's way to build a set from a single
    ''' permission.
    ''' </summary>
    ReadOnly Property ApplyPermission() As PermissionSet
    ReadOnly Property TestAssembly() As String
    ''' <summary>
    ''' Configure CASUtility to do a SetPermitOnly for the supplied test.
    ''' </summary>
    ''' <param name="TestName">Which test to run.</param>
    Sub SetPermitOnly(ByVal TestName As String)

    ''' <summary>
    ''' Get the permission sets for the user code groups at the named level
    ''' </summary>
    ''' <param name="Level">The security level for which the code groups are found. It should
    ''' be one of the values returned by GetLevels.</param>
    ''' <returns>A collection of code groups with their permission sets.</returns>
    Function GetLocalPermissionSets(ByVal Level As String) As Hashtable


    ''' <summary>
    ''' Create a user permission set based on a supplied permission.
    ''' </summary>
    ''' <param name="PermissionToApply">The permission to be applied.</param>
    ''' <returns>A permission set built from the supplied permission.</returns>
    Function BuildPermitOnlyPermissionSet(ByVal PermissionToApply As CodeAccessPermission) As PermissionSet

    ''' <summary>
    ''' Return the possible valid security levels for policy setting
    ''' </summary>
    ''' <returns>An array of strings, containing the security policy levels.</returns>
    Function GetLevels() As String()

    ''' <summary>
    ''' Specify a timer delegate to be called periodically
    ''' </summary>
    ''' <param name="TimerDelegate">The Sub to be called.</param>
    Sub SetTimerDelegate(ByVal TimerDelegate As TimerCallbackDelegate)

    ''' <summary>
    ''' Specify an asynchronous timer delegate to be called periodically
    ''' </summary>
    ''' <param name="timerdelegate">The Sub to be called.</param>
    Sub SetAsyncTimerDelegate(ByVal timerdelegate As TimerCallbackDelegate)


    ''' <summary>
    ''' Add a text string to the report
    ''' </summary>
    ''' <param name="note">The text to be displayed in the report.</param>
    Sub AddProgressNoteToReport(ByVal note As String)

    ''' <summary>
    ''' Try to close a window by caption
    ''' </summary>
    ''' <param name="WindowCaption">The caption of the window to be closed.</param>
    Sub TryToCloseWindow(ByVal WindowCaption As String)

    ''' <summary>
    ''' Sets focus to the specified window
    ''' </summary>
    ''' <param name="TargetForm">The form to have the focus.</param>
    Sub SetWindowsFocus(ByVal TargetForm As System.Windows.Forms.Form)


    ''' <summary>
    ''' Click on an arbitrary foreground window
    ''' </summary>
    ''' <param name="windowname">Caption of the window.</param>
    Sub ClickControlOnForegroundWindow(ByVal windowname As String)


    ''' <summary>
    ''' Click a window by name
    ''' </summary>
    ''' <param name="windowname">The window to be clicked.</param>
    Sub ClickWindow(ByVal windowname As String)

    ''' <summary>
    ''' Click the supplied control
    ''' </summary>
    ''' <param name="f">The control to be clicked.</param>
    Sub ClickControl(ByVal f As Control)

    ''' <summary>
    ''' Click the supplied control at the given coordinates
    ''' </summary>
    ''' <param name="f">The control to be clicked.</param>
    ''' <param name="X">The X coordinates for this click</param>
    ''' <param name="Y">The Y coordinates for this click</param>
    Sub ClickControl(ByVal f As Control, ByVal X As Integer, ByVal Y As Integer)
End Interface
