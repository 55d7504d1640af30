Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Threading
Imports System.Reflection
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Resources

<System.Drawing.ToolboxBitmap(GetType(System.Drawing.Bitmap))> _
    Public Class ClientLicense
    Inherits Component

    Public Event DeferredInstallComplete(ByVal results As InstallErrorResults)

    'API used to test internet connectivity
    Friend Declare Function InternetGetConnectedStateEx Lib "wininet.dll" Alias "InternetGetConnectedStateEx" ( _
        ByRef lpdwFlags As Integer, _
        ByVal lpszConnectionName As Text.StringBuilder, _
        ByVal dwNameLen As Integer, _
        ByVal dwReserved As Integer _
        ) As Boolean

    Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
        fa()
    End Sub

    Sub New()
        MyBase.New()
        'This call is required by the Windows.Forms Form Designer.
        fa()
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows.Forms Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub fa()
        mp_servertimeout = mpc_defaultTimeOut
    End Sub

    'Takes actual values instead of properties for speed
    Public Sub New(ByVal ApplicationName As String, ByVal Password As String, ByVal PublicKey As String)
        MyBase.New()
        mp_servertimeout = mpc_defaultTimeOut

        'Textual entries
        If ApplicationName = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
        End If

        If Password = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "Password")
        End If

        If PublicKey = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PublicKey")
        End If

        'Do not set the defaulthosts here.

        mp_appname = ApplicationName
        mp_password = Password

        mp_publickey = PublicKey
    End Sub

    Public Sub New(ByVal ResourceName As String)
        'Instantiates from resource. This is a safer method.
        fa()
        LoadLicenseResources(Assembly.GetCallingAssembly, ResourceName)
    End Sub

    <Description("URL of license servers to use")> _
   <Category("Licensing")> _
   Public Property LicenseServers() As String()
        Get
            Return mp_defaulthosts
        End Get
        Set(ByVal Value As String())
            If mp_resourceisloaded = True AndAlso Value Is Nothing Then
                'if resource has been loaded, then ignore nulls set by the designer
                Return
            End If

            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            'Ensure that entries end with atctivator.asmx
            If Not Value Is Nothing Then
                For index As Integer = 0 To Value.Length - 1
                    Dim tempentry As String = Value(index)

                    If tempentry.ToLower.EndsWith("activator.asmx") = False Then

                        If tempentry.EndsWith("/") = False Then
                            tempentry = tempentry & "/"
                        End If

                        tempentry = tempentry & "activator.asmx"

                        Value(index) = tempentry
                    End If
                Next
            End If
            mp_defaulthosts = Value

        End Set
    End Property

    <Description("Timeout to use when contacting licensing servers"), Category("Licensing"), DefaultValue(mpc_defaultTimeOut)> _
   Public Property ServerTimeout() As Integer
        Get
            Return mp_servertimeout
        End Get
        Set(ByVal Value As Integer)
            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_servertimeout = Value
        End Set
    End Property

    <Description("Identifies the application or component being licensed"), Category("Licensing")> _
       Public Property ApplicationName() As String
        Get
            Return mp_appname
        End Get
        Set(ByVal Value As String)
            If mp_resourceisloaded Then
                ' as these properties are set through the resource, the designer gets initialized
                ' with a null version of them. We ignore that call -- it simply corresponds to the resource
                ' set in the design-time version of the component.
                Return
            End If

            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_appname = Value
        End Set
    End Property

    <Description("Identifies the name of the resource file containing licensing information"), Category("Licensing")> _
    Public Property ResourceName() As String
        Get
            Return mp_resourcename
        End Get
        Set(ByVal Value As String)
            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_resourcename = Value

            If Not DesignMode Then
                Me.LoadLicenseResources(Assembly.GetCallingAssembly, mp_resourcename)
                mp_resourceisloaded = True
            End If
        End Set
    End Property

    <Description("Specifies the public key for the licenesed application"), Category("Licensing")> _
    Public Property PublicKey() As String
        Get
            Return mp_publickey
        End Get
        Set(ByVal Value As String)
            If mp_resourceisloaded = True Then
                ' as these properties are set through the resource, the designer gets initialized
                ' with a null version of them. We ignore that call -- it simply corresponds to the resource
                ' set in the design-time version of the component.
                Return
            End If

            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_publickey = Value
        End Set
    End Property

    Public WriteOnly Property ApplicationPassword() As String
        Set(ByVal Value As String)
            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_password = Value
        End Set
    End Property

    <DefaultValue(0)> _
    <Description("The number of days a demo installation is valid. Zero for no demo support")> _
     <Category("Licensing")> _
    Public Property DemoExpiration() As Integer
        Get
            Return mp_demoexpiration
        End Get
        Set(ByVal Value As Integer)
            If mp_resourceisloaded = True Then
                ' as these properties are set through the resource, the designer gets initialized
                ' with a null version of them. We ignore that call -- it simply corresponds to the resource
                ' set in the design-time version of the component.
                Return
            End If

            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            If Value < 0 Or Value > 365 Then
                Throw New ArgumentOutOfRangeException("Days")
            End If

            mp_demoexpiration = Value
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property LicenseFilePath() As String
        Get
            If mp_licensefilepath Is Nothing Then
                If mp_appname = "" Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
                End If

                mp_licensefilepath = CallingAssemblyLocator.GetCallingDirectory() & "\" & mp_appname & ".dlsc"
            End If

            Return mp_licensefilepath
        End Get
        Set(ByVal Value As String)
            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_licensefilepath = Value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
        Get
            Return mp_additionalids
        End Get
        Set(ByVal Value As ISystemIdentifier())
            Dim sysid As ISystemIdentifier
            'Verify that only letters and numbers are being used, and names are 50 characters or less, values 64 characters or less
            Dim validator As New Regex("^(\w|[/=\+])+$")

            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            For Each sysid In Value
                If sysid.Name = "" OrElse sysid.Name.Length > 50 OrElse validator.IsMatch(sysid.Name) = False Then
                    Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.InvalidCharsInCustomData, _
                            New String() {sysid.Name})
                End If

                Dim values() As String = sysid.Values

                For Each onevalue As String In values
                    If onevalue = "" OrElse onevalue.Length > 64 OrElse validator.IsMatch(onevalue) = False Then
                        Throw MachineLicenseException.CreateException( _
                            MachineLicenseException.MachineLicenseExceptionTypes.InvalidCharsInCustomData, _
                            New String() {sysid.Name & ":" & onevalue})
                    End If
                Next
            Next

            mp_additionalids = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Property CustomData() As StringDictionary
        Get
            Return mp_customdata
        End Get
        Set(ByVal Value As StringDictionary)
            If mp_inasync = True Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            mp_customdata = Value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property DemoVersion() As Boolean
        Get
            Return mp_isdemo
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Licensed() As Boolean
        Get
            Return mp_islicensed
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property DeferredLicense() As Boolean
        Get
            Return mp_deferredinstall
        End Get
    End Property

    <Browsable(False)> _
   Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            Return mp_installerror
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property InstallThread() As Thread
        Get
            Return mp_thread
        End Get
    End Property

    <Browsable(False)> _
     Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return mp_demodaysremaining
        End Get
    End Property


    'Verifies licenses. Note that a given validation may generate a result that indicates a
    'successful verification, but may still be requesting an update.

    'If DeferredCheckInBackground is true then servers are contacted asynchronously if deferred activation
    'is required
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus
        InitializeInstallStatus()

        'Operation is not asynchronous!
        If mp_inasync = True Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If mp_appname = "" OrElse mp_password = "" OrElse mp_publickey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        LoadLicenseFromFile()

        If mp_doc Is Nothing Then
            Return ValidationStatus.InvalidCertificate
        End If

        Dim checker As New LicenseValidator(Nothing, mp_appname, mp_password)

        checker.AddIdentifiers(mp_additionalids)
        checker.CustomData = mp_customdata

        checker.ValidateLicense(mp_doc, mp_publickey, False)

        If checker.Status <> ValidationStatus.Success Then
            Return checker.Status
        End If

        If checker.IsDemo = True AndAlso checker.IsDemoExpired = True Then
            Return ValidationStatus.DemoExpired
        ElseIf checker.IsDemo = True Then
            mp_isdemo = True
            mp_demodaysremaining = checker.DemoDaysRemaining
        Else
            mp_islicensed = True
        End If

        If checker.IsSignatureValid = True Then
            'Well that was a waste of time -- everything's fine and dandy.
            Return ValidationStatus.Success
        End If

        'Oops -- we do need to re-certify
        If DeferredCheckInBackground = True Then
            'Everything's fine... until we can verify
            If checker.IsDemo Then
                mp_isdemo = True
            Else
                mp_islicensed = True
            End If


            mp_deferredinstall = True
            BeginInstallActivation()
            mp_installerror = InstallErrorResults.AsyncRequestStarted
            Return ValidationStatus.TempSuccess
        Else
            'OK here we do it synchronously
            mp_installerror = FinishInstallActivation()

            'At this point License is erroranious or active -- no temporary valid.
            Select Case mp_installerror
                Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning
                    'We're cool
                    Return ValidationStatus.Success

                Case Else
                    Return ValidationStatus.TempSuccess
            End Select
        End If

    End Function

    'Installs a license from an installation code
    Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As InstallErrorResults
        Dim certcreator As LicenseValidator
        Dim icode As InstallationCodeChecker

        InitializeInstallStatus()


        'Operation is not asynchronous!
        If mp_inasync = True Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If mp_appname = "" OrElse mp_password = "" OrElse mp_publickey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If InstallMode = InstallationModes.SyncActivationRequired Then
            If mp_defaulthosts Is Nothing OrElse mp_defaulthosts.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        'Decode installation code
        icode = New InstallationCodeChecker(InstallationCode, mp_password)

        If icode.IsValid = False Then
            Return InstallErrorResults.InvalidCode
        End If

        'Stub out default values for arguments.
        Dim lResult As InstallErrorResults

        'Generate certificate and load the license document
        certcreator = New LicenseValidator(icode, mp_appname, mp_password)

        certcreator.AddIdentifiers(mp_additionalids)
        certcreator.CustomData = mp_customdata

        mp_doc = certcreator.MakeLicenseCert

        mp_democode = False

        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                SaveCertificate(mp_doc)
                mp_deferredinstallinitiated = True
                BeginInstallActivation()
                Return InstallErrorResults.AsyncRequestStarted

            Case InstallationModes.SyncActivationRequired
                mp_installerror = FinishInstallActivation()
                Return mp_installerror

            Case InstallationModes.SyncAllowDeferred
                SaveCertificate(mp_doc)
                mp_deferredinstallinitiated = True
                mp_installerror = FinishInstallActivation()
                Return mp_installerror

            Case Else
                Return lResult
        End Select
    End Function

    'Installs a demo version of a license.
    Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults
        Dim lResult As InstallErrorResults
        Dim certcreator As LicenseValidator

        InitializeInstallStatus()

        'Operation is not asynchronous!
        If mp_inasync = True Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If mp_serversdisabled = False AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If mp_defaulthosts Is Nothing OrElse mp_defaulthosts.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        If mp_appname = "" OrElse mp_password = "" OrElse mp_publickey = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If mp_demoexpiration <= 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)
        End If


        'Generate certificate and save as appropriate name
        certcreator = New LicenseValidator(Nothing, mp_appname, mp_password)

        certcreator.AddIdentifiers(mp_additionalids)
        certcreator.CustomData = mp_customdata

        certcreator.DemoExpiration = mp_demoexpiration

        mp_doc = certcreator.MakeLicenseCert

        'The cert is always saved, unless it's a synchronous activation setup.
        If InstallMode <> InstallationModes.SyncActivationRequired Then
            SaveCertificate(mp_doc)
        End If

        mp_democode = True

        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                SaveCertificate(mp_doc)
                mp_deferredinstallinitiated = True
                BeginInstallActivation()
                Return InstallErrorResults.AsyncRequestStarted

            Case InstallationModes.SyncActivationRequired
                mp_installerror = FinishInstallActivation()
                Return mp_installerror

            Case InstallationModes.SyncAllowDeferred
                SaveCertificate(mp_doc)
                mp_deferredinstallinitiated = True
                mp_installerror = FinishInstallActivation()
                Return mp_installerror

            Case Else
                Return lResult
        End Select

    End Function

    'Tests a runtime key to see if it is appropriate to this
    'application/password combination
    Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
        If runtimekey = "" Then
            Return False
        End If

        Try
            Dim keyparts() As String = runtimekey.Split(","c)

            If keyparts.Length <> 3 Then
                Return False
            End If

            'Test for which type of key to test.
            Dim keytype As String = keyparts(0)

            Select Case keytype
                Case "S"
                    'Compare with public key
                    Dim keyguid As New Guid(keyparts(1))

                    Return SignatureVerifier.VerifySignature(mp_publickey, keyparts(2), keyguid)

                Case "D"
                    'Compare with password
                    If keyparts(1) = CryptoUtilities.GetAsciiString(CryptoUtilities.Decrypt(Convert.FromBase64String(keyparts(2)), _
                                                CryptoUtilities.DeriveKeyBytes(mp_password))) Then
                        Return True
                    Else
                        Return False
                    End If

                Case Else
                    'Don't know what this key is.
                    Return False

            End Select
        Catch
            Return False
        End Try
    End Function

    'Tests a installation key to see if it is appropriate 
    Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
        Dim icode As InstallationCodeChecker

        'Decode installation code
        icode = New InstallationCodeChecker(InstallCode, mp_password)

        Return icode.IsValid
    End Function

    ' Generic method to obtain a string description of a result code.
    Public Function GetResultDescription(ByVal ValidationResult As ValidationStatus) As String
        Return MachineLicenseException.GetLocalizedString(System.Enum.GetName(GetType(ValidationStatus), ValidationResult))
    End Function

    Public Function GetResultDescription(ByVal InstallationResult As InstallErrorResults) As String
        Return MachineLicenseException.GetLocalizedString(System.Enum.GetName(GetType(InstallErrorResults), InstallationResult))
    End Function

    Private Sub LoadLicenseResources(ByVal myAssembly As Assembly, ByVal ResourceName As String)
        'Instantiates this component based upon resources embedded in the calling assembly  
        Dim tempsalt() As Byte

        If mp_inasync = True Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        'Change the resource name to the mangled one in the dll.
        Dim manifestnames() As String

        'Extract the values in the resource stream
        Dim resreader As ResourceReader
        Dim strmReses As Stream

        Try
            manifestnames = myAssembly.GetManifestResourceNames()

            If manifestnames Is Nothing Then
                Throw MachineLicenseException.CreateException( _
                    MachineLicenseException.MachineLicenseExceptionTypes.ResourceError, _
                    Nothing, _
                    New String() {ResourceName})
            End If

            Dim mangled As String = (ResourceName & ".resources").ToLower

            For Each fname As String In manifestnames
                If fname.ToLower.EndsWith(mangled) Then
                    ResourceName = fname
                    Exit For
                End If
            Next

            strmReses = myAssembly.GetManifestResourceStream(ResourceName)

            If strmReses Is Nothing Then
                Throw MachineLicenseException.CreateException( _
                    MachineLicenseException.MachineLicenseExceptionTypes.ResourceError, _
                    New String() {ResourceName})
            End If

            resreader = New ResourceReader(strmReses)

            Dim myEnum As IDictionaryEnumerator = resreader.GetEnumerator

            While myEnum.MoveNext
                Select Case myEnum.Key
                    Case "a"
                        mp_demoexpiration = CType(myEnum.Value, Integer)
                    Case "b"
                        tempsalt = CType(myEnum.Value, Byte())
                    Case "c"
                        mp_publickey = myEnum.Value.ToString
                    Case "d"
                        mp_appname = myEnum.Value.ToString
                    Case "DefaultHost"
                        Me.mp_defaulthosts = New String() {myEnum.Value.ToString}
                End Select
            End While

            'Recreate the password.

            mp_password = CryptoUtilities.GetAsciiString(CryptoUtilities.Decrypt(tempsalt, CryptoUtilities.DeriveKeyBytes(mp_appname)))

        Catch ex As Exception
            Throw MachineLicenseException.CreateException( _
                    MachineLicenseException.MachineLicenseExceptionTypes.ResourceError, _
                    ex, _
                    New String() {ResourceName})
        Finally
            If Not resreader Is Nothing Then
                resreader.Close()
            End If
            If Not strmReses Is Nothing Then
                strmReses.Close()
            End If
        End Try
    End Sub

    Private Sub LoadLicenseFromFile()
        Dim loadeddoc As New XmlDocument

        Try
            loadeddoc.Load(Me.LicenseFilePath)
            mp_doc = loadeddoc
        Catch ex As Exception
            mp_doc = Nothing
        End Try

    End Sub

    Private Sub SaveCertificate(ByVal savedoc As XmlDocument, Optional ByVal donotoverwrite As Boolean = False)
        'Saves a license file, unless donotoverwrite is set and the file
        'already exists.
        If savedoc Is Nothing Then
            Return
        End If

        mp_doc = savedoc

        Dim licenseinfo As FileInfo
        Try
            If donotoverwrite = True Then

                licenseinfo = New FileInfo(Me.LicenseFilePath)

                If licenseinfo.Exists = True Then
                    Return
                Else
                    If mp_installerror = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                        mp_installerror = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    End If
                End If
            End If

            'Certificate does not exist, or do not overwrite is false.
            savedoc.Save(Me.LicenseFilePath)

        Catch ex As Exception
            mp_installerror = InstallErrorResults.CertSaveError
        End Try
    End Sub

    'Removes the machine certificate.
    Private Sub RemoveCertificate()
        Dim licenseinfo As FileInfo

        licenseinfo = New FileInfo(Me.LicenseFilePath)

        If licenseinfo.Exists Then
            licenseinfo.Delete()
        End If
    End Sub

    'This does a standard synchronous activation request
    'It returns a result code even in the async case, though it is not so useful.
    Private Function FinishInstallActivation() As InstallErrorResults
        Dim bIsReplace As Boolean   'True if replacing an existing certificate
        Dim signature() As Byte
        Dim rawcert() As Byte
        Dim tempdoc As XmlDocument
        Dim signresult As SigningResults

        Dim needcertdeleted As Boolean


        'Get the signed document

        Dim symkey() As Byte
        Dim strmSig As MemoryStream
        Dim licensingserveracknowledged As Boolean


        bIsReplace = mp_deferredinstallinitiated
        mp_deferredinstallinitiated = False

        If mp_serversdisabled = False Then
            If mp_defaulthosts Is Nothing OrElse mp_defaulthosts.Length = 0 Then
                mp_installerror = InstallErrorResults.NoLicenseServers
                Return mp_installerror
            End If
        End If

        Try
            ' Encrypt with asymmetric key

            Dim docData As Byte()
            Try
                rawcert = SignatureVerifier.EncryptWithPublicKey(mp_publickey, mp_doc, symkey, signature)

                If rawcert Is Nothing OrElse symkey Is Nothing Then
                    mp_installerror = InstallErrorResults.InvalidCertificate
                    Return InstallErrorResults.InvalidCertificate
                End If

            Catch
                mp_installerror = InstallErrorResults.InvalidCertificate
                Return InstallErrorResults.InvalidCertificate
            End Try

            If mp_serversdisabled = True Then
                'No access to the licensing servers.
                mp_installerror = InstallErrorResults.DeferServerError
                Return InstallErrorResults.DeferServerError
            End If

            'Now start trying to sign this.
            Dim ActorCaller As ActivationCaller
            Dim onehost As String

            ActorCaller = New ActivationCaller()
            ActorCaller.Timeout = mp_servertimeout
            ActorCaller.AllowAutoRedirect = True

            For Each onehost In mp_defaulthosts
                'Set the URL and do the signature.
                'if NoSuchApplication or ServerError result exists use the next server.
                ActorCaller.Url = onehost
                Try
                    docData = ActorCaller.Activate(mp_appname, rawcert, symkey, signresult)

                    If Not docData Is Nothing Then
                        'Decrypt with symmetric key and place into certificate
                        docData = CryptoUtilities.Decrypt(docData, signature)
                    End If

                    licensingserveracknowledged = True

                    If signresult <> SigningResults.NoSuchApplication AndAlso signresult <> SigningResults.ServerError Then
                        'It's possible that the server had no record of the given application.
                        'If so, cycle to a new server in case the first does not have a
                        'record.
                        Exit For
                    End If

                Catch
                End Try
            Next

            If licensingserveracknowledged = False Then
                'Discovered server error, so set
                signresult = SigningResults.NoLicenseServer
            End If

            'Now we have the certificate document back, and it's signed.
            If Not docData Is Nothing Then
                strmSig = New MemoryStream(docData)

                tempdoc = New XmlDocument
                tempdoc.XmlResolver = Nothing

                tempdoc.Load(strmSig)
            End If

            Select Case signresult
                Case SigningResults.AlreadySigned
                    mp_installerror = InstallErrorResults.InvalidCertificate

                Case SigningResults.CertInvalid
                    mp_installerror = InstallErrorResults.InvalidCertificate

                Case SigningResults.CodeReuseBlock
                    mp_installerror = InstallErrorResults.CodeReuseBlocked

                    If bIsReplace Then
                        RemoveCertificate()
                    End If

                Case SigningResults.CodeReuseWarning
                    mp_installerror = InstallErrorResults.CodeReuseWarning

                Case SigningResults.DemoExpired
                    mp_installerror = InstallErrorResults.DemoExpired

                Case SigningResults.DemoInstallOnRegisteredSystem
                    mp_installerror = InstallErrorResults.DemoInstallOnRegisteredSystem
                    needcertdeleted = True

                Case SigningResults.InvalidCode
                    mp_installerror = InstallErrorResults.InvalidCode

                    If bIsReplace Then
                        RemoveCertificate()
                    End If

                Case SigningResults.NoSuchApplication
                    mp_installerror = InstallErrorResults.NoSuchApplication

                Case SigningResults.ServerError
                    mp_installerror = InstallErrorResults.ServerError

                Case SigningResults.Success
                    mp_installerror = InstallErrorResults.NoError
                Case SigningResults.NoLicenseServer
                    mp_installerror = InstallErrorResults.NoLicenseServers
            End Select

            If Not tempdoc Is Nothing Then
                'We have a document so we do something with it.
                SaveCertificate(tempdoc, needcertdeleted)
            End If


            Return mp_installerror

        Catch ex As Exception
            mp_installerror = InstallErrorResults.ServerError
            Return mp_installerror

        Finally
            If mp_inasync = True Then
                'Raise event if it's listening.
                RaiseEvent DeferredInstallComplete(mp_installerror)
            End If
            mp_inasync = False
        End Try
    End Function

    Private Function BeginInstallActivation() As InstallErrorResults
        mp_thread = New System.Threading.Thread(New ThreadStart(AddressOf BeginInstallActivationCallback))
        mp_thread.Name = "InstallActivationThread"
        mp_inasync = True
        mp_thread.Start()

        Return InstallErrorResults.AsyncRequestStarted
    End Function

    Private Sub BeginInstallActivationCallback()
        FinishInstallActivation()
        mp_thread = Nothing
    End Sub

    Private Sub InitializeInstallStatus()
        mp_isdemo = False
        mp_islicensed = False
        mp_deferredinstall = False
        mp_installerror = InstallErrorResults.NoOperationCalled
    End Sub

    Private Function HasInternet() As Boolean
        Dim buffer As New Text.StringBuilder(128)

        Dim istate As Integer

        Dim x As Boolean

        x = InternetGetConnectedStateEx(istate, buffer, 127, 0)

        If x AndAlso (istate And 32) <> 0 Then
        End If

    End Function

#Region "Private Member Variables"

    Private mp_demoexpiration As Integer
    Private mp_password As String
    Private mp_publickey As String
    Private mp_defaulthosts() As String

    Private mp_licensefilepath As String
    Private mp_doc As XmlDocument

    Private mp_additionalids() As ISystemIdentifier
    Private mp_customdata As StringDictionary

    'These track what the object knows.
    Private mp_isdemo As Boolean
    Private mp_islicensed As Boolean
    Private mp_deferredinstall As Boolean
    Private mp_installerror As InstallErrorResults

    'Set when making a license: True for a demo.
    Private mp_democode As Boolean

    'Thread information
    Private mp_inasync As Boolean
    Private mp_thread As System.Threading.Thread

    'Application name into component
    Private mp_appname As String

    'Timeout
    Private Const mpc_defaultTimeOut As Integer = 7500
    Private mp_servertimeout As Integer
    Private mp_resourcename As String


    'Deferred installation has been initiated
    Private mp_deferredinstallinitiated As Boolean

    'Specifies if the component was created by resource
    Private mp_resourceisloaded As Boolean

    'Specifies that the licensing servers are not contacted
    Private mp_serversdisabled As Boolean

    Private mp_strictcheck As Boolean
    Private mp_requireinternet As Boolean

    'Days remaining in a demo installation
    Private mp_demodaysremaining As Integer

#End Region

#Region "Resources 2"

    Private Const RES2_ONEFILE As Integer = 1

    Private Const RES2_CERTWITHENGINE As Integer = 2

    Private Const RES2_ADDRESS As Integer = 4

    Private Const RES2_REQUIREID As Integer = 8

    Private Const RES2_NOPHOENIXMODE As Integer = 16

    Private Const RES2_LOWPERMISSIONS As Integer = 32

    Private Const RES2_ENCRIPTMESSAGES As Integer = 64

#End Region
End Class
