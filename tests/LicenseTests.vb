Imports System.Reflection
Imports System.Xml
Imports Ralnorix.MachineLicense

''' <summary>
''' The machine license library (006) through ClientLicense, as a program uses it: the CASTester10
''' resource embedded in this assembly, the certificate in a temporary folder.
''' </summary>
Public Class LicenseTests

    ' A test application of its own (not CAS/Tester), so that a valid installation code can be
    ' shown: the code's check group is made from this application's password.
    Private Const TestApp As String = "LicenseTestApp"
    ''' <summary>
    ''' With TestApp, this password builds every test-application ClientLicense.
    ''' VerifyInstallationCode and VerifyRuntimeKey results depend on it: the same runtime key fails
    ''' under "other-password".
    ''' </summary>
    Private Const TestPassword As String = "test-password"
    ''' <summary>
    ''' The theory below accepts this code without dashes and in lower case. It rejects it with one
    ''' digit changed in the third group or in the last group (the latter by the InstallLicense
    ''' test).
    ''' </summary>
    Private Const TestCode As String = "5E1A-7C0B-93D2-F8D7440A"

    Private Shared Function NewFolder() As String
        ' A GUID in "N" form gives each call its own temp folder, so certificates written by
        ' different tests never meet.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "licensetests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' The CAS/Tester client (resource CASTester10), its certificate in a new folder.
    Private Shared Function NewCasTesterLicense() As ClientLicense
        Dim lic As New ClientLicense("CASTester10")
        ' InstallDemo and VerifyLicense use this path, so each test starts with no certificate
        ' there.
        lic.LicenseFilePath = Path.Combine(NewFolder(), "CasTester10.dlsc")
        Return lic
    End Function

    Private Shared Function NewTestAppLicense() As ClientLicense
        ' The test application takes the public key read from the CASTester10 resource. It has no
        ' demo days of its own, so InstallDemo throws unless DemoExpiration is set first.
        Dim lic As New ClientLicense(TestApp, TestPassword, New ClientLicense("CASTester10").PublicKey)
        lic.LicenseFilePath = Path.Combine(NewFolder(), TestApp & ".dlsc")
        Return lic
    End Function

    <Fact>
    Public Sub InstallDemo_ThenVerifyLicense_ReportsThirtyDayDemo()
        Dim lic As ClientLicense = NewCasTesterLicense()
        ' In Admin mode the demo certificate is written to LicenseFilePath and NoError comes back.
        Assert.Equal(InstallErrorResults.NoError, lic.InstallDemo(InstallationModes.Admin))
        Assert.True(File.Exists(lic.LicenseFilePath))

        ' The activator is asked to sign the certificate; the stand-in refuses, so it stays unsigned.
        lic.LicenseServers = New String() {"http://licenseserver.example/"}
        ' The certificate passes while unsigned, but only as TempSuccess.
        Assert.Equal(ValidationStatus.TempSuccess, lic.VerifyLicense(False))
        Assert.True(lic.DemoVersion)
        Assert.False(lic.Licensed)
        ' Verified right after installation, so all 30 demo days remain.
        Assert.Equal(30, lic.DemoDaysRemaining)
    End Sub

    ''' <summary>
    ''' Each case installs a good demo certificate, changes one part of its XML or deletes the file,
    ''' and expects the matching status.
    ''' </summary>
    <Theory>
    <InlineData("expired", ValidationStatus.DemoExpired)>
    <InlineData("hand-edited", ValidationStatus.InvalidCertificate)>
    <InlineData("other application", ValidationStatus.MissingOrIncorrectApplication)>
    <InlineData("other machine", ValidationStatus.IncorrectSystem)>
    <InlineData("missing", ValidationStatus.InvalidCertificate)>
    Public Sub VerifyLicense_RefusesCertificate(ByVal kind As String, ByVal expected As ValidationStatus)
        ' Every case gets its own folder, so one case's edits never reach another's certificate.
        Dim lic As ClientLicense = NewCasTesterLicense()
        lic.InstallDemo(InstallationModes.Admin)

        Dim doc As New XmlDocument()
        doc.Load(lic.LicenseFilePath)
        Dim info As XmlNode = doc.SelectSingleNode("/LicenseInfo")
        Select Case kind
            Case "expired"
                ' The expiry becomes the installation moment, which has passed by now.
                info.SelectSingleNode("ExpirationDate").InnerText = info.SelectSingleNode("InstallationDate").InnerText
            Case "hand-edited"
                ' Moving the expiry gives InvalidCertificate, while the "expired" edit to the
                ' installation moment gives DemoExpired instead.
                info.SelectSingleNode("ExpirationDate").InnerText = "2099-12-31"
            Case "other application"
                info.SelectSingleNode("Application/Name").InnerText = "OtherApp10"
            Case "other machine"
                ' Each identifier becomes the base64 of a random GUID's 16 bytes, so none matches
                ' this machine.
                For Each id As XmlNode In info.SelectNodes("SystemIdentifiers/Identifier")
                    id.InnerText = Convert.ToBase64String(Guid.NewGuid().ToByteArray())
                Next
        End Select
        ' The file is saved in every case, so "missing" deletes a file that exists.
        doc.Save(lic.LicenseFilePath)
        If kind = "missing" Then File.Delete(lic.LicenseFilePath)

        Assert.Equal(expected, lic.VerifyLicense(False))
        ' A refused certificate must not leave DemoVersion set.
        Assert.False(lic.DemoVersion)
    End Sub

    <Fact>
    Public Sub InstallLicense_ValidCodeWritesLicense_InvalidCodeIsRefused()
        Dim lic As ClientLicense = NewTestAppLicense()
        ' A code whose last group is altered fails the check before anything is written, so no
        ' license file appears.
        Assert.Equal(InstallErrorResults.InvalidCode, lic.InstallLicense(TestCode.Replace("F8D7", "F8D8"), InstallationModes.SyncAllowDeferred))
        Assert.False(File.Exists(lic.LicenseFilePath))

        ' No server is set, so activation is deferred and the unsigned license stands for now.
        Assert.Equal(InstallErrorResults.NoLicenseServers, lic.InstallLicense(TestCode, InstallationModes.SyncAllowDeferred))
        Assert.Equal(ValidationStatus.TempSuccess, lic.VerifyLicense(False))
        Assert.True(lic.Licensed)
        Assert.False(lic.DemoVersion)
        ' The file keeps the code as InstallKey with the dashes removed. It is found anywhere in
        ' the document through "//".
        Assert.Equal(TestCode.Replace("-", ""), New XmlDocument() With {.InnerXml = File.ReadAllText(lic.LicenseFilePath)}.SelectSingleNode("//InstallKey").InnerText)
    End Sub

    ''' <summary>
    ''' Valid codes may be uppercase with dashes or lowercase without. A changed digit, the last
    ''' group alone, or a non-hex 'Z' all fail.
    ''' </summary>
    <Theory>
    <InlineData(TestCode, True)>
    <InlineData("5e1a7c0b93d2f8d7440a", True)>
    <InlineData("5E1A-7C0B-93D3-F8D7440A", False)>
    <InlineData("F8D7440A", False)>
    <InlineData("5E1A-7C0B-93DZ-F8D7440A", False)>
    Public Sub VerifyInstallationCode_ChecksTheCheckGroup(ByVal code As String, ByVal valid As Boolean)
        ' An empty RSA key element is enough, as checking the code does not need a usable public
        ' key.
        Dim lic As New ClientLicense(TestApp, TestPassword, "<RSAKeyValue/>")
        Assert.Equal(valid, lic.VerifyInstallationCode(code))
    End Sub

    <Fact>
    Public Sub VerifyRuntimeKey_AcceptsTheValidatorsKeyOnly()
        Dim lic As ClientLicense = NewTestAppLicense()
        ' A 30-day demo period lets the test application, which has none, install a demo
        ' certificate.
        lic.DemoExpiration = 30
        lic.InstallDemo(InstallationModes.Admin)
        Dim doc As New XmlDocument()
        doc.Load(lic.LicenseFilePath)

        ' The runtime key as LicenseValidator.RuntimeKey makes it for a validated certificate.
        Dim validatorType As Type = GetType(ClientLicense).Assembly.GetType("Ralnorix.MachineLicense.LicenseValidator")
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        ' Constructor arguments are Nothing, the application name and its password.
        Dim validator As Object = Activator.CreateInstance(validatorType, flags, Nothing, New Object() {Nothing, TestApp, TestPassword}, Nothing)
        ' ValidateLicense runs on the loaded certificate with the license's public key; RuntimeKey
        ' is read after it.
        validatorType.GetMethod("ValidateLicense", flags).Invoke(validator, New Object() {doc, lic.PublicKey, False})
        Dim key As String = CStr(validatorType.GetProperty("RuntimeKey", flags).GetValue(validator, Nothing))

        ' The key has three comma-separated fields; here the first is "D".
        Assert.StartsWith("D,", key)
        Assert.True(lic.VerifyRuntimeKey(key))
        Dim parts() As String = key.Split(","c)
        ' Changing the second field, the first field, making the third non-base64, or dropping the
        ' third each makes the key fail.
        Assert.False(lic.VerifyRuntimeKey("D," & Guid.NewGuid().ToString() & "," & parts(2)))
        Assert.False(lic.VerifyRuntimeKey("S," & parts(1) & "," & parts(2)))
        Assert.False(lic.VerifyRuntimeKey("D," & parts(1) & ",not-base64"))
        Assert.False(lic.VerifyRuntimeKey("D," & parts(1)))
        ' The same key fails for a license built with another password.
        Assert.False(New ClientLicense(TestApp, "other-password", lic.PublicKey).VerifyRuntimeKey(key))
    End Sub

    <Fact>
    Public Sub GetResultDescription_GivesTextForEveryResult()
        Dim lic As ClientLicense = NewCasTesterLicense()
        ' Every enum value must have a description other than its bare name, so no value falls
        ' through to ToString.
        For Each status As ValidationStatus In [Enum].GetValues(GetType(ValidationStatus))
            Assert.NotEqual(status.ToString(), lic.GetResultDescription(status))
        Next
        For Each result As InstallErrorResults In [Enum].GetValues(GetType(InstallErrorResults))
            Assert.NotEqual(result.ToString(), lic.GetResultDescription(result))
        Next
        Assert.Equal("The demo period has expired.", lic.GetResultDescription(ValidationStatus.DemoExpired))
    End Sub

    <Fact>
    Public Sub Errors_AreMachineLicenseExceptionsWithText()
        ' An unknown resource name throws in the constructor, with the name in the message.
        Dim ex As MachineLicenseException = Assert.Throws(Of MachineLicenseException)(Function() New ClientLicense("NoSuchResource"))
        Assert.Contains("license resource 'NoSuchResource'", ex.Message)

        ' An application without demo days cannot install a demo.
        ex = Assert.Throws(Of MachineLicenseException)(Function() NewTestAppLicense().InstallDemo(InstallationModes.Admin))
        Assert.Contains("no demo period", ex.Message)
    End Sub

End Class
