' CommandLine
' /r:System.Windows.Forms.dll
' CAS/Tester test script (VB) for the ControlSample After user control (015). Like the Before
' controls, it has no Test method: the tester hosts the control on its own form and calls the
' member given with /CL=, Test(), which sets that form's caption through SetWindowText or, when
' that call fails, through the form's Text. Each entry of DenyPermissions is one test. Run from
' the repository root (after the demo installer, see README):
'   xvfb-run -a stubs/env.sh mono bin/CASTester/Ralnorix.CASTester11.exe examples/ControlSampleAfter.vb /AF 015_ControlSampleAfter/src/bin/Debug/ControlSampleAfter.dll /CL=ControlSample_After.ControlSample_After.Test
Imports System.Collections
Imports System.Security.Permissions
Imports Ralnorix.CASTester

Public Class TestScript
    Public DenyPermissions As New Hashtable()
    Public TestDescriptions As New Hashtable()

    Public Sub New(ByVal utility As ICASUtility)
        DenyPermissions.Add("UnmanagedCode", New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
        DenyPermissions.Add("UIWindows", New UIPermission(UIPermissionWindow.NoWindows))

        TestDescriptions.Add("UnmanagedCode", "Test() without unmanaged code (SetWindowText)")
        TestDescriptions.Add("UIWindows", "Test() without permission to use windows")
    End Sub
End Class
