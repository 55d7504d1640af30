' Contract for issuing a license key per usage mode and verifying a runtime key.
Imports System.ComponentModel

Public Interface IDlsLicensedComponent
    Function GetLicenseKey(ByVal usage As LicenseUsageMode) As String
    Function VerifyLicenseKey(ByVal RuntimeKey As String) As Boolean
End Interface
