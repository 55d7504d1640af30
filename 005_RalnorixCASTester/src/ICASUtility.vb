' Declares the helper contract handed to test code. It covers querying and building permission
' sets, setting up PermitOnly, registering timer callbacks, adding report notes, and driving
' windows and controls. TimerCallbackDelegate takes that same contract as its argument, so a
' scheduled callback works through the helper it is given.
Option Strict On

Imports System.Security
Imports System.Security.Policy
Imports System.Security.Permissions
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports Microsoft.Win32


Public Interface ICASUtility

    ReadOnly Property ApplyPermission() As System.Security.PermissionSet

    ReadOnly Property TestAssembly() As String

    Sub SetPermitOnly(ByVal TestName As String)

    Function GetLocalPermissionSets(ByVal Level As String) As Hashtable

    ''' <summary>
    ''' Wraps one CodeAccessPermission in a PermissionSet, the type on which PermitOnly can be
    ''' called.
    ''' </summary>
    Function BuildPermitOnlyPermissionSet(ByVal PermissionToApply As CodeAccessPermission) As PermissionSet

    ReadOnly Property UsePermitOnly() As Boolean

    Function GetLevels() As String()

    Sub SetTimerDelegate(ByVal TimerDelegate As TimerCallbackDelegate)

    Sub SetAsyncTimerDelegate(ByVal timerdelegate As TimerCallbackDelegate)

    Sub AddProgressNoteToReport(ByVal note As String)

    Sub TryToCloseWindow(ByVal WindowCaption As String)
    Sub SetWindowsFocus(ByVal TargetForm As Form)

    Sub ClickControlOnForegroundWindow(ByVal windowname As String)

    Sub ClickWindow(ByVal windowname As String)

    Sub ClickControl(ByVal f As Control)

    ''' <summary>
    ''' This overload takes X and Y coordinates, while the single-argument form above takes no
    ''' position.
    ''' </summary>
    Sub ClickControl(ByVal f As Control, ByVal X As Integer, ByVal Y As Integer)
End Interface

Public Delegate Sub TimerCallbackDelegate(ByVal HelperFunctions As ICASUtility)

Friend Enum TestScriptLanguage
    VB
    CS
End Enum
