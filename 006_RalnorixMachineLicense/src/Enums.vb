Public Enum InstallationModes

    'Synchronous license installation is used when you don't provide a web deferral
    'database for your component. It guarantees an immediate and synchronus response
    'and throws an error if a timeout or serious error occurs. It can only be used once
    'a license code has been assigned to a customer

    SyncActivationRequired = 0

    'Synchronous license installation with deferral to a web service for later activation
    'occurs when you specify a backup web deferral file for your component and the server
    'is unavailable

    SyncAllowDeferred = 1


    'Asynchronous installation allows for temporary activation even when the server
    'is unavailable. You can check the result of this installation using the last activations
    'retrieval methods. Additionally you can assign the functionality of an installation result
    'event to the AsyncInstallationComplete event in the object which is fired in a separate
    'thread after the deferred async installation has occured

    AsyncAllowDeferred = 2

    'An administrator's install: the certificate is saved on this system and no server is contacted

    Admin = 3
End Enum

''' <summary>
''' Codes 0 to 5 are warnings or notices, and codes from 100 up are failures. Keep new codes in the
''' matching range.
''' </summary>
Public Enum InstallErrorResults

    'No error
    NoError = 0

    CodeReuseWarning = 1

    DeferServerError = 2

    'Async Request starter, not a failure, worth noting.
    AsyncRequestStarted = 3

    'It seems that DNS couldn't find the web service
    NoLicenseServers = 4

    'A demo install on a previously registered system
    DemoInstallOnPrevRegisteredSystem = 5

    'Invalid Authorization Code
    InvalidCode = 100
    CodeReuseBlocked = 101

    'Security problem
    InvalidCertificate = 102

    'Problem at the server or with the communications, retry later
    ServerError = 103

    'Shouldn't occur unless you pick the wrong ID for your component
    NoSuchApplication = 104
    DemoInstallOnRegisteredSystem = 105

    'Server rejects demo install because demo period has expired
    DemoExpired = 106

    'An installation error that occurred while attempting for local installation 
    CertSaveError = 107

    ''' <summary>
    ''' Reported when no install operation has been run.
    ''' </summary>
    NoOperationCalled = 108

End Enum

''' <summary>
''' XML serialization writes members by name under this namespace, so renaming one changes the
''' serialized form.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://licenseserver.example/")> _
Public Enum SigningResults
    Success = 0
    DemoExpired = 1
    InvalidCode = 2
    CodeReuseWarning = 3
    CodeReuseBlock = 4
    CertInvalid = 5
    ServerError = 6
    AlreadySigned = 7
    NoSuchApplication = 8
    DemoInstallOnRegisteredSystem = 9
    NoLicenseServer = 10

End Enum

''' <summary>
''' TempSuccess is separate from Success, so checks for a valid state must handle both.
''' </summary>
Public Enum ValidationStatus
    Success = 0
    TempSuccess = 1
    MissingOrIncorrectApplication = 2
    SignatureVerificationError = 3
    InvalidCertificate = 4
    MissingInstallKey = 5
    IncorrectSystem = 6
    DemoExpired = 7
End Enum
