Imports System.ComponentModel

Public Class DlsLicense
    Inherits System.ComponentModel.License
    ''' <summary>
    ''' Stores the key as given, without checking it; LicenseKey returns it unchanged.
    ''' </summary>
    Sub New(ByVal RuntimeKey As String)
        _sKey = RuntimeKey
    End Sub

    Private _sKey As String

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return _sKey
        End Get
    End Property

    ''' <summary>
    ''' Holds no resources, so there is nothing to release.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub
End Class
