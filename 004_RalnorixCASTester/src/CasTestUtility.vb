' Implements the ICASUtility services a test script calls: it reads the security policy hierarchy
' to list levels and named permission sets, records which tests should run under PermitOnly, and
' forwards window focus and click requests to AssertedUtilities and progress notes to MainReport.
' GetPermissionSets is the single place that walks a policy level. As it walks, it caches the set
' named Everything in a shared field, and EverythingSet relies on that cache. The Set methods
' store timer callbacks, and the matching Invoke methods later fire them, passing this instance.
Imports System.Security
Imports System.Security.Policy
Imports System.Security.Permissions
Imports System.Reflection

Partial Friend Class CasTestUtility
    Implements ICASUtility


    Private CustomPermissionSet As PermissionSet

    Private PermitOnly As Boolean
    ''' <summary>
    ''' Names of tests that should run under PermitOnly; UsePermitOnly checks the current test name
    ''' against this list, and a name added twice is simply stored twice.
    ''' </summary>
    Private m_PermitOnlyTests As ArrayList = New ArrayList()
    Private m_CurrentTest As String
    ''' <summary>
    ''' Shared across instances and filled only by GetPermissionSets, when the level it walks holds
    ''' a set named Everything.
    ''' </summary>
    Private Shared m_EverythingPermission As NamedPermissionSet
    Private _TimerCallback As TimerCallbackDelegate
    Private _AsyncTimerCallback As TimerCallbackDelegate

    Friend ReadOnly Property EverythingSet() As NamedPermissionSet
        Get
            ' The cache may be empty on first use, so walking the Machine level fills it; if that
            ' level has no Everything set the field stays Nothing and the next check throws.
            If m_EverythingPermission Is Nothing Then
                GetPermissionSets("Machine")
            End If
            If m_EverythingPermission Is Nothing Then
                Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoEverythingPermission)
            End If
            Return m_EverythingPermission
        End Get
    End Property

    Public ReadOnly Property TestAssembly() As String Implements ICASUtility.TestAssembly
        Get
            Return IO.Path.GetFullPath(m_CommandLineInfo.AssemblyToTest)
        End Get
    End Property

    Public Sub SetPermitOnly(ByVal TestName As String) Implements ICASUtility.SetPermitOnly

        ' An empty or Nothing name is ignored, since VB string comparison treats Nothing as equal
        ' to "".
        If TestName = "" Then
            Exit Sub
        End If

        m_PermitOnlyTests.Add(TestName)
    End Sub

    Public Function GetLocalPermissionSets(ByVal Level As String) As System.Collections.Hashtable Implements ICASUtility.GetLocalPermissionSets

        Dim list As New Hashtable
        ' Sets are read from the Machine level regardless of Level.
        Dim permissionlist As ArrayList = GetPermissionSets("Machine")

        For Each perm As NamedPermissionSet In permissionlist
            Dim PermissionName As String = perm.Name
            ' The Internet, LocalIntranet and Nothing sets gain read and path-discovery access to
            ' the assembly under test, so a test running with them can still load it; every
            ' branch, these included, adds the set keyed by its name and marks that name for
            ' PermitOnly.
            If PermissionName = "Internet" OrElse _
            PermissionName = "LocalIntranet" OrElse _
            PermissionName = "Nothing" Then
                ' Allow reading the assembly under test.
                perm.AddPermission(New FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, _
                    Me.TestAssembly))
                list.Add(perm.Name, perm)
                SetPermitOnly(perm.Name)

            ElseIf PermissionName = "FullTrust" Then
                list.Add(perm.Name, perm)
                SetPermitOnly(perm.Name)
            ElseIf PermissionName = "Everything" Then
                list.Add(perm.Name, perm)
                SetPermitOnly(perm.Name)
            Else
                list.Add(perm.Name, perm)
                SetPermitOnly(perm.Name)
            End If
        Next

        Return list
    End Function

    Public ReadOnly Property UsePermitOnly() As Boolean Implements ICASUtility.UsePermitOnly
        Get
            ' True only when the current test's name was earlier passed to SetPermitOnly, as
            ' GetLocalPermissionSets does for every set it returns.
            Return m_PermitOnlyTests.Contains(m_CurrentTest)
        End Get
    End Property

    Public Function GetLevels() As String() Implements ICASUtility.GetLevels
        Dim policyLevel As Policy.PolicyLevel
        Dim tp As System.Collections.IEnumerator
        Dim list As New ArrayList


        ' Labels are collected in the order PolicyHierarchy enumerates the levels; ToArray with a
        ' String type yields a typed array, so the CType succeeds.
        tp = SecurityManager.PolicyHierarchy
        While tp.MoveNext
            policyLevel = CType(tp.Current, Policy.PolicyLevel)
            list.Add(policyLevel.Label)
        End While
        Return CType(list.ToArray(GetType(String)), String())

    End Function


    Friend Shared Function GetPermissionSets(ByVal Level As String) As ArrayList
        Dim list As New ArrayList
        Dim tp As System.Collections.IEnumerator
        Dim policyLevel As Policy.PolicyLevel
        Dim p As NamedPermissionSet

        tp = SecurityManager.PolicyHierarchy
        While tp.MoveNext
            policyLevel = CType(tp.Current, Policy.PolicyLevel)
            ' Labels match case-insensitively, so "machine" finds the Machine level; only the
            ' first matching level is read, and Nothing comes back when no level matches.
            If policyLevel.Label.ToLower() = Level.ToLower() Then
                For Each p In policyLevel.NamedPermissionSets
                    ' Caching here lets EverythingSet work after any call that walks the level
                    ' holding this set.
                    If p.Name = "Everything" Then
                        m_EverythingPermission = p
                    End If
                    list.Add(p)
                Next
                Return list
            End If
        End While
        Return Nothing
    End Function

    ' Perhaps this should come through a notification object - I suppose the 
    ' delegate is a notification object...
    Public Sub SetTimerDelegate(ByVal TimerDelegate As TimerCallbackDelegate) Implements ICASUtility.SetTimerDelegate
        _TimerCallback = TimerDelegate
    End Sub

    Public Sub SetAsyncTimerDelegate(ByVal timerdelegate As TimerCallbackDelegate) Implements ICASUtility.SetAsyncTimerDelegate
        _AsyncTimerCallback = timerdelegate
    End Sub

    Friend Sub InvokeTimerDelegate()
        ' Both Invoke methods do nothing until a delegate has been set, and they pass this
        ' instance so the callback can reach the utility.
        If Not _TimerCallback Is Nothing Then
            _TimerCallback.Invoke(Me)
        End If
    End Sub

    Friend Sub InvokeAsyncTimerDelegate()
        If Not _AsyncTimerCallback Is Nothing Then
            _AsyncTimerCallback.Invoke(Me)
        End If
    End Sub

    Public Sub AddProgressNoteToReport(ByVal note As String) Implements ICASUtility.AddProgressNoteToReport
        MainReport.AddProgressNote(note)
    End Sub

    Public Sub TryToCloseWindow(ByVal WindowCaption As String) Implements ICASUtility.TryToCloseWindow
        AssertedUtilities.TryToCloseWindow(WindowCaption)
    End Sub

    Public Sub SetWindowsFocus(ByVal TargetForm As System.Windows.Forms.Form) Implements ICASUtility.SetWindowsFocus
        ' A missing form is reported as a misuse of the utility interface, with the method name as
        ' the message argument; an empty window name below is handled the same way.
        If TargetForm Is Nothing Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.BadICasUtility, New String() {"SetWindowsFocus"})
        End If

        AssertedUtilities.SetWindowsFocus(TargetForm)
    End Sub

    Public Sub ClickControlOnForegroundWindow(ByVal windowname As String) Implements ICASUtility.ClickControlOnForegroundWindow

        If windowname = "" Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.BadICasUtility, New String() {"ClickControlOnForegroundWindow"})
        End If

        AssertedUtilities.ClickControlOnForegroundWindow(windowname)
    End Sub

    Public Sub ClickWindow(ByVal windowname As String) Implements ICASUtility.ClickWindow
        AssertedUtilities.ClickWindow(windowname)
    End Sub

    Public Sub ClickControl(ByVal WindowToClick As System.Windows.Forms.Control) Implements ICASUtility.ClickControl

        AssertedUtilities.ClickControl(WindowToClick)

    End Sub
    ''' <summary>
    ''' Click on a control at a given position.
    ''' </summary>
    ''' <param name="WindowToClick"></param>
    ''' <param name="X">X position to click at</param>
    ''' <param name="Y">Y position to click at</param>
    ''' <remarks></remarks>
    Public Sub ClickControl(ByVal WindowToClick As System.Windows.Forms.Control, ByVal X As Integer, ByVal Y As Integer) Implements ICASUtility.ClickControl

        AssertedUtilities.ClickControl(WindowToClick, X, Y)

    End Sub
End Class
