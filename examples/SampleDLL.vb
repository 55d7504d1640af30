' CAS/Tester test script (VB) for the SampleDLL library (017). Each entry of DenyPermissions and
' ApplyPermissionSets is one test: Test runs under that restriction and calls SampleDLLClass's
' public members. Run from the repository root (after the demo installer, see README):
'   xvfb-run -a stubs/env.sh mono bin/CASTester/Ralnorix.CASTester11.exe examples/SampleDLL.vb /AF 017_SampleDLL/src/bin/Debug/SampleDLL.dll
Imports System
Imports System.Collections
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports Ralnorix.CASTester

Public Class TestScript
    Public DenyPermissions As New Hashtable()
    Public ApplyPermissionSets As New Hashtable()
    Public TestDescriptions As New Hashtable()

    Public Sub New(ByVal utility As ICASUtility)
        DenyPermissions.Add("FileIO", New FileIOPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("Registry", New RegistryPermission(PermissionState.Unrestricted))
        DenyPermissions.Add("UnmanagedCode", New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
        ApplyPermissionSets.Add("Nothing", New PermissionSet(PermissionState.None))
        utility.SetPermitOnly("Nothing")

        TestDescriptions.Add("FileIO", "SampleDLL without file access")
        TestDescriptions.Add("Registry", "SampleDLL without the registry")
        TestDescriptions.Add("UnmanagedCode", "SampleDLL without unmanaged code (GetTickCount)")
        TestDescriptions.Add("Nothing", "SampleDLL with no permissions at all")
    End Sub

    Public Sub Test(ByVal testAssembly As System.Reflection.Assembly, ByVal utility As ICASUtility)
        Dim sampleType As Type = testAssembly.GetType("SampleDLL.SampleDLLClass", True)
        Dim sample As Object = Activator.CreateInstance(sampleType, New Object() {10})

        sampleType.GetMethod("PubSmallInternalIncrement").Invoke(sample, Nothing)
        utility.AddProgressNoteToReport("Internal value: " & sampleType.GetMethod("WrapSomeCalls").Invoke(sample, Nothing).ToString())
        utility.AddProgressNoteToReport("Shared value: " & sampleType.GetMethod("PubSharedRetInt").Invoke(Nothing, Nothing).ToString())

        ' The library writes and reads back the file it is given.
        sampleType.GetProperty("MyFileName").SetValue(sample, System.IO.Path.Combine(System.IO.Path.GetTempPath(), "sampledll-example.txt"), Nothing)
        sampleType.GetMethod("WriteSpecifiedFile").Invoke(sample, Nothing)
        sampleType.GetMethod("ReadSpecifiedFile").Invoke(sample, Nothing)
        utility.AddProgressNoteToReport("File size: " & sampleType.GetMethod("GetFileSize").Invoke(sample, Nothing).ToString())
        sampleType.GetMethod("GetCASTesterRegistryVersion").Invoke(sample, Nothing)
        utility.AddProgressNoteToReport("Tick count: " & sampleType.GetMethod("UnManagedFunctionCall").Invoke(sample, Nothing).ToString())
    End Sub
End Class
