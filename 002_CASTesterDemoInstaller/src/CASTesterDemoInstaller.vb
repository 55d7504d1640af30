' Acts on a single command-line switch from the form's Load handler, then closes the form without
' further interaction. "uninstall" deletes files kept beside the executable, while
' "internalinstall" and "debug" install a demo license through the licensing component and report
' the outcome as the process exit code. Any other command line shows a description and closes.
' Switches, the license server address, the registry value name and messages are all assembled at
' run time by concatenating the short text fields declared at the top.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO

Public Class CASTesterDemoInstaller
    Inherits System.Windows.Forms.Form

    Private strDefaultServer As String = "http://www.ralnorix.com"
    Private strDefaultService As String = "DlsServer"
    Private strCasTester As String = "CasTester10.dlsc"

    ''' <summary>
    ''' Subkey of HKEY_LOCAL_MACHINE read during uninstall; its value named by joining
    ''' strDesktopRegistryName and strDesktopRegistryVersion decides whether strCasTester is
    ''' deleted.
    ''' </summary>
    Private strLicenseInfoKey As String = "SOFTWARE\Ralnorix, Inc.\Ralnorix CAS/Tester"
    Private strCASTesterLauncher As String = "castesterlauncher11.xml"


    Private strDesktopRegistryName As String = "VS2002Demo"

    Private strSlash As String = "\"

    Private strInstallerName As String = "CAS/Tester Demo Installer"
    Private strInstallError As String = "Error occurred installing CAS/Tester Demo - "
    Private strExceptionOccurred As String = "Exception occurred"
    ''' <summary>
    ''' These fragments are joined to form the recognised switches: "un"+"install",
    ''' "internal"+"install" and "de"+"bug".
    ''' </summary>
    Private strAdminUnInstall As String = "un"
    Private strHost As String = "host"
    Private strAdminInstall As String = "internal"

    Private strCancel As String = "Exit"
    Private strInstall As String = "install"
    Private strLicenseName As String = "license"
    Private strCode As String = " code "
    Private strUserInstall As String = "de"
    Private strPassword As String = "password"
    Private strIs As String = "is "
    Private strErrorCode As String = "bug"
    Private strUser As String = "user"

    Private strComments As String = "This application is used by the Ralnorix CAS/Tester Windows Installer."
    Private strDesktopRegistryVersion As String = "Version"

    Private strDls As String = "dls"
    Private strW As String = "w"
    Private strActivator As String = "activator"
    Private strAsmx As String = "asmx"
    '_________________________________________slashes____________________________________
    Private strTrailingSlash As String = "/"
    Private strPeriod As String = "."
    Private strColon As String = ":"
    '________________________________________________________________________________

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub CASTesterDemoInstaller_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strPathName As String = strPassword
        Dim strLicenseServer As String

        Dim nInstallCode As Integer
        Dim InstallResult As Ralnorix.MachineLicense.InstallErrorResults
        Dim strAdminArguments As String = strErrorCode & strCode & strUser
        Dim nReturnCode As Integer = 0

        ' Command() yields the raw argument text; trimming and lowercasing make the switch match
        ' ignore surrounding spaces and letter case.
        Dim strcommand As String = Command().Trim.ToLower()
        If strcommand = strAdminUnInstall & strInstall Then

            'if strVersion = "" then uninstall Cast\tester demo in case it was installed

            Dim fDesktop As Boolean = False
            Try
                Dim localMachineKey As Microsoft.Win32.RegistryKey

                localMachineKey = Registry.LocalMachine.OpenSubKey(strLicenseInfoKey)
                ' A missing subkey or value makes this line throw, which the Catch treats the same
                ' as an empty value.
                Dim cmdString As String = localMachineKey.GetValue(strDesktopRegistryName & _
                                                                   strDesktopRegistryVersion).ToString()

                If cmdString.Length = 0 Then
                    fDesktop = True
                End If

            Catch
                fDesktop = True
            End Try

            strPathName = Application.ExecutablePath
            ' Keeps the executable's folder without a trailing separator, which is why strSlash is
            ' inserted before each file name.
            strPathName = strPathName.Substring(0, strPathName.LastIndexOf(IO.Path.DirectorySeparatorChar))

            ' Errors are swallowed, so a missing file does not block closing; if the first delete
            ' throws, the launcher file is left in place.
            Try
                If fDesktop Then File.Delete(strPathName & strSlash & strCasTester)
                File.Delete(strPathName & strSlash & strCASTesterLauncher)
            Catch
            End Try
            Close()

            Return

        ElseIf strcommand = strAdminInstall & strInstall Then

            Try
                ' Swaps "www" in the default host for "dls", then appends the service name and
                ' "activator.asmx" to form the single activation endpoint.
                strLicenseServer = strDefaultServer.Replace(strW & strW & strW, strDls) & _
                  strTrailingSlash & strDefaultService & strTrailingSlash & strActivator & _
                  strPeriod & strAsmx
                ClientLicense1.LicenseServers = New String() {strLicenseServer}
                InstallResult = ClientLicense1.InstallDemo(Ralnorix.MachineLicense.InstallationModes.Admin)

                ' NoError and DemoInstallOnPrevRegisteredSystem leave the exit code at 0. Other results below 100
                ' also leave it at 0, and results of 100 or more are returned as the exit code.
                Select Case InstallResult
                    Case Ralnorix.MachineLicense.InstallErrorResults.NoError, Ralnorix.MachineLicense.InstallErrorResults.DemoInstallOnPrevRegisteredSystem

                    Case Else
                        nInstallCode = CInt(InstallResult)
                        If nInstallCode >= 100 Then
                            nReturnCode = nInstallCode
                        End If
                End Select
            Catch Ex As System.Exception
                MessageBox.Show(strExceptionOccurred & vbCrLf & Ex.Message, strInstallerName, MessageBoxButtons.OK)
                ' An exception yields -2, distinct from the passed-through install results, which
                ' are always 100 or more.
                nReturnCode = -2

            End Try


            ' For example, a result with value 150 exits with 150, while one with value 42 exits
            ' with 0.
            System.Environment.ExitCode = nReturnCode
            Close()


            Return

        ElseIf strcommand = strUserInstall & strErrorCode Then

            Try
                strLicenseServer = strDefaultServer.Replace(strW & strW & strW, strDls) & _
                        strTrailingSlash & strDefaultService & strTrailingSlash & strActivator & _
                        strPeriod & strAsmx
                ClientLicense1.LicenseServers = New String() {strLicenseServer}
                ' The debug switch performs the same Admin-mode install as the internal switch,
                ' differing only in the message boxes it shows.
                InstallResult = ClientLicense1.InstallDemo(Ralnorix.MachineLicense.InstallationModes.Admin)

                Select Case InstallResult
                    Case Ralnorix.MachineLicense.InstallErrorResults.NoError, Ralnorix.MachineLicense.InstallErrorResults.DemoInstallOnPrevRegisteredSystem

                    Case Else
                        nInstallCode = CInt(InstallResult)
                        If nInstallCode >= 100 Then
                            nReturnCode = nInstallCode
                        End If
                End Select
            Catch Ex As System.Exception
                If strcommand = strUserInstall & strErrorCode Then
                    MessageBox.Show(strExceptionOccurred & vbCrLf & Ex.Message, strInstallerName, MessageBoxButtons.OK)
                End If
                nReturnCode = -2

            End Try

            ' Always shown in this branch, even on success; if InstallDemo threw, InstallResult
            ' still holds its default value and is described as such.
            MessageBox.Show(strInstallError & ClientLicense1.GetResultDescription(InstallResult) & _
                     vbCrLf & strCancel & strCode & strIs & nReturnCode.ToString, strInstallerName, MessageBoxButtons.OK)

            System.Environment.ExitCode = nReturnCode
            Close()


            Return

        End If


        ' Reached only when no recognised switch was given.
        MessageBox.Show(strComments, strInstallerName, MessageBoxButtons.OK)
        Close()

    End Sub

    Private Sub ClientLicense1_DemoExpired(ByVal Index As Integer)
        Dim strAppPath As String
        Dim strAdminParam As String = strHost & strAdminInstall & strLicenseName
        Try
            strAppPath = Application.ExecutablePath
            ' Keeps the trailing backslash; with no backslash in the path, -1 + 1 gives 0 and the
            ' folder becomes empty.
            strAppPath = strAppPath.Substring(0, strAppPath.LastIndexOf("\") + 1)
            ' Starts the quoted path formed from the folder plus "host"+"internal"+"license"; any
            ' failure is ignored and the form closes in Finally regardless.
            Process.Start(ChrW(&H22) & strAppPath & strAdminParam & ChrW(&H22))
        Catch Ex As System.Exception
        Finally
            Close()
        End Try

    End Sub

End Class
