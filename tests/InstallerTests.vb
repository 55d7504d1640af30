Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Ralnorix.MachineLicense

''' <summary>
''' The CAS/Tester Demo Installer (002): the exe, copied with the license library into a new folder,
''' is run with each switch, so its form's Load does the work as it does for the Windows Installer.
''' Each run gets an X display of its own, where a message box is answered with the Return key.
''' </summary>
Public Class InstallerTests

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As String) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
    Private Declare Function XFlush Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Private Declare Function XTestFakeKeyEvent Lib "libXtst.so.6" (ByVal display As IntPtr, ByVal keycode As Integer, ByVal isPress As Boolean, ByVal delay As IntPtr) As Integer

    Private Const XK_Return As Integer = &HFF0D

    Private Shared Function NewInstallFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "installertests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(GetType(CASTesterDemoInstaller.CASTesterDemoInstaller).Assembly.Location, Path.Combine(dir, "CASTesterDemoInstaller.exe"))
        File.Copy(GetType(ClientLicense).Assembly.Location, Path.Combine(dir, "Ralnorix.MachineLicense.dll"))
        Return dir
    End Function

    ''' <summary>
    ''' Runs the installer with the switch, pressing Return every half second while it runs (this
    ''' answers a message box); gives its exit code and, in boxes, the number of presses.
    ''' </summary>
    Private Shared Function RunInstaller(ByVal dir As String, ByVal switch As String, ByRef boxes As Integer) As Integer
        Dim xvfb As New Process()
        xvfb.StartInfo = New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 800x600x24 -nolisten tcp")
        xvfb.StartInfo.UseShellExecute = False
        xvfb.StartInfo.RedirectStandardOutput = True
        xvfb.StartInfo.RedirectStandardError = True
        xvfb.Start()
        Try
            Dim display As String = ":" & xvfb.StandardOutput.ReadLine().Trim()
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(dir, "CASTesterDemoInstaller.exe") & """ " & switch)
            info.UseShellExecute = False
            info.EnvironmentVariables("DISPLAY") = display
            Dim installer As Process = Process.Start(info)
            Dim x As IntPtr = XOpenDisplay(display)
            Try
                Dim keycode As Integer = XKeysymToKeycode(x, New IntPtr(XK_Return))
                boxes = 0
                For tries As Integer = 1 To 120
                    If installer.WaitForExit(500) Then Return installer.ExitCode
                    XTestFakeKeyEvent(x, keycode, True, IntPtr.Zero)
                    XTestFakeKeyEvent(x, keycode, False, IntPtr.Zero)
                    XFlush(x)
                    boxes += 1
                Next
                installer.Kill()
                Throw New TimeoutException("The installer did not end: " & switch)
            Finally
                XCloseDisplay(x)
            End Try
        Finally
            xvfb.Kill()
            xvfb.WaitForExit()
        End Try
    End Function

    <Theory>
    <InlineData("internalinstall")>
    <InlineData("debug")>
    Public Sub Install_WritesDemoCertificateBesideExe(ByVal switch As String)
        Dim dir As String = NewInstallFolder()
        Dim boxes As Integer
        Assert.Equal(0, RunInstaller(dir, switch, boxes))
        ' "debug" waits in its result box until it is answered.
        If switch = "debug" Then Assert.True(boxes > 0)

        Dim lic As New ClientLicense("CASTester10")
        lic.LicenseFilePath = Path.Combine(dir, "CasTester10.dlsc")
        Assert.Equal(ValidationStatus.TempSuccess, lic.VerifyLicense(False))
        Assert.True(lic.DemoVersion)
        Assert.Equal(30, lic.DemoDaysRemaining)
    End Sub

    <Fact>
    Public Sub Uninstall_DeletesCertificateAndLauncherSettings()
        Dim dir As String = NewInstallFolder()
        File.WriteAllText(Path.Combine(dir, "CasTester10.dlsc"), "<LicenseInfo/>")
        File.WriteAllText(Path.Combine(dir, "castesterlauncher11.xml"), "<Settings/>")
        Dim boxes As Integer
        Assert.Equal(0, RunInstaller(dir, "uninstall", boxes))
        Assert.False(File.Exists(Path.Combine(dir, "CasTester10.dlsc")))
        Assert.False(File.Exists(Path.Combine(dir, "castesterlauncher11.xml")))
        Assert.True(File.Exists(Path.Combine(dir, "CASTesterDemoInstaller.exe")))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("internalinstall now")>
    Public Sub NoSwitch_ShowsInformationAndInstallsNothing(ByVal switch As String)
        Dim dir As String = NewInstallFolder()
        Dim boxes As Integer
        Assert.Equal(0, RunInstaller(dir, switch, boxes))
        Assert.True(boxes > 0)
        Assert.False(File.Exists(Path.Combine(dir, "CasTester10.dlsc")))
    End Sub

End Class
