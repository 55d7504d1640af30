// CAS/Tester test script (C#) for the SampleDLL library (017). Each entry of DenyPermissions is one
// test: Test runs with that permission denied and calls SampleDLLClass's public members.
// Run from the repository root:
//   xvfb-run -a stubs/env.sh mono bin/CASTester/Ralnorix.CASTester11.exe examples/SampleDLL.cs /AF 017_SampleDLL/src/bin/Debug/SampleDLL.dll
using System;
using System.Collections;
using System.Reflection;
using System.Security.Permissions;
using Ralnorix.CASTester;

public class TestScript
{
    public Hashtable DenyPermissions = new Hashtable();
    public Hashtable TestDescriptions = new Hashtable();

    public TestScript(ICASUtility utility)
    {
        DenyPermissions.Add("FileIO", new FileIOPermission(PermissionState.Unrestricted));
        DenyPermissions.Add("Environment", new EnvironmentPermission(PermissionState.Unrestricted));
        DenyPermissions.Add("Registry", new RegistryPermission(PermissionState.Unrestricted));
        DenyPermissions.Add("UnmanagedCode", new SecurityPermission(SecurityPermissionFlag.UnmanagedCode));

        TestDescriptions.Add("FileIO", "SampleDLL without file access");
        TestDescriptions.Add("Environment", "SampleDLL without environment variables");
        TestDescriptions.Add("Registry", "SampleDLL without the registry");
        TestDescriptions.Add("UnmanagedCode", "SampleDLL without unmanaged code");
    }

    public void Test(Assembly testAssembly, ICASUtility utility)
    {
        Type sampleType = testAssembly.GetType("SampleDLL.SampleDLLClass", true);
        object sample = Activator.CreateInstance(sampleType, new object[] { 5 });

        sampleType.GetMethod("PubAddInternal").Invoke(sample, new object[] { 2 });
        utility.AddProgressNoteToReport("Internal value: " + sampleType.GetMethod("GetInternalValue").Invoke(sample, null));

        // The library reads the file it is given: here the tested assembly itself.
        sampleType.GetProperty("MyFileName").SetValue(sample, utility.TestAssembly, null);
        sampleType.GetMethod("ReadSpecifiedFile").Invoke(sample, null);
        sampleType.GetMethod("GetFileSize").Invoke(sample, null);
        sampleType.GetMethod("GetEnvironmentStringCount").Invoke(sample, null);
        sampleType.GetMethod("GetCASTesterRegistryVersion").Invoke(sample, null);
        sampleType.GetMethod("UnManagedFunctionCall").Invoke(sample, null);
    }
}
