' CommandLine
' /r:System.Windows.Forms.dll
' CAS/Tester test script (VB) for the ControlSample Before user controls (008 and 012, the same
' members). It has no Test method: the tester hosts the control on its own form and calls the
' member given with /CL=, Test(), which sets that form's caption through SetWindowText. Each entry
' of DenyPermissions is one test. Run from the repository root (after the demo installer, see README):
'   xvfb-run -a stubs/env.sh mono bin/CASTester/Ralnorix.CASTester11.exe examples/ControlSampleBefore.vb /AF 008_ControlSampleBefore/src/bin/Debug/ControlSampleBefore.dll /CL=ControlSample_Before.ControlSample_Before.Test
'   (012: /AF 012_ControlSampleBefore/src/bin/Debug/ControlSampleBefore.dll)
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
