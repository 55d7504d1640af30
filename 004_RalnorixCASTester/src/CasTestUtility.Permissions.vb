Imports System.Security
Imports System.Security.Permissions

Partial Friend Class CasTestUtility

    ''' <summary>
    ''' The permission set of the current test, set by dx: denied, or with PermitOnly the only
    ''' permissions allowed.
    ''' </summary>
    Public ReadOnly Property ApplyPermission() As PermissionSet Implements ICASUtility.ApplyPermission
        Get
            Return CustomPermissionSet
        End Get
    End Property

    ''' <summary>
    ''' Builds a set holding only the supplied permission and read access to the tested assembly,
    ''' so the assembly can still be loaded under PermitOnly.
    ''' </summary>
    ''' <param name="PermissionToApply">The permission to be applied.</param>
    ''' <returns>A permission set built from the supplied permission.</returns>
    Public Function BuildPermitOnlyPermissionSet(ByVal PermissionToApply As CodeAccessPermission) As PermissionSet Implements ICASUtility.BuildPermitOnlyPermissionSet
        Dim permitSet As New PermissionSet(PermissionState.None)

        permitSet.AddPermission(PermissionToApply)
        permitSet.AddPermission(New FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, Me.TestAssembly))
        Return permitSet
    End Function

    ''' <summary>
    ''' Sets the test's permissions: one permission or a permission set, and the test's name,
    ''' which UsePermitOnly looks up among the names registered through SetPermitOnly.
    ''' </summary>
    ''' <param name="permission">A single permission, or Nothing when a set is given.</param>
    ''' <param name="permissions">A permission set, or Nothing when a single permission is given.</param>
    ''' <param name="testName">The key of the test in the script.</param>
    Friend Sub dx(ByVal permission As CodeAccessPermission, ByVal permissions As PermissionSet, ByVal testName As Object)
        m_CurrentTest = testName.ToString

        If permission Is Nothing Then
            CustomPermissionSet = permissions
        ElseIf UsePermitOnly Then
            CustomPermissionSet = BuildPermitOnlyPermissionSet(permission)
        Else
            CustomPermissionSet = New PermissionSet(PermissionState.None)
            CustomPermissionSet.AddPermission(permission)
        End If
    End Sub

End Class
