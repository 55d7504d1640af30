' Class template: the tester's built-in test script for class mode (/CL= without a script). It is
' embedded in the tester as a resource and compiled at run time, not compiled into the tester.
' Each key of DenyPermissions is one standard permission test; the ClassTemplateDescription
' resource describes each key (no PrintingPermission: Mono's PrintingPermission.ToXml gives
' Nothing, so the report could not describe it). There is no Test method, so the /CL= class or
' method is what each test calls.
Imports System.Collections
Imports System.Net
Imports System.Security.Permissions
Imports Ralnorix.CASTester

Public Class TestScript

    Public DenyPermissions As New Hashtable

    Public Sub New(ByVal Utility As ICASUtility)
        DenyPermissions.Add("FileIOPermission", New FileIOPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("IsolatedStorageFilePermission", New IsolatedStorageFilePermission(PermissionState.Unrestricted))
        DenyPermissions.Add("FileDialogPermission", New FileDialogPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("RegistryPermission", New RegistryPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("EnvironmentPermission", New EnvironmentPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("UIPermission", New UIPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("ReflectionPermission", New ReflectionPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("UnmanagedCode", New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
        DenyPermissions.Add("WebPermission", New WebPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("SocketPermission", New SocketPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("DnsPermission", New DnsPermission(PermissionState.Unrestricted))
    End Sub

End Class
