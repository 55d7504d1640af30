Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Friend Class CryptoUtilities
    Private Shared cachedBytes() As Byte

    Friend Shared Function DeriveKeyBytes(ByVal text As String) As Byte()
        Dim key(15) As Byte
        Dim hash() As Byte = Sha1Hash(text)
        Array.Copy(hash, 2, key, 0, 16)
        Return key
    End Function

    Friend Shared Function Sha1Hash(ByVal text As String) As Byte()
        Dim result() As Byte
        Dim sha As New SHA1Managed
        sha.ComputeHash(GetAsciiBytes(text))
        result = sha.Hash
        sha.Clear()
        Return result
    End Function

    Friend Shared Function Sha256Hash(ByVal text As String) As Byte()
        Dim result() As Byte
        Dim sha As New SHA256Managed
        sha.ComputeHash(GetAsciiBytes(text))
        result = sha.Hash
        sha.Clear()
        Return result
    End Function

    Friend Shared Function IsFrenchUICulture() As Boolean
        Static isFrench As Boolean
        Static cultureChecked As Boolean
        If Not cultureChecked Then
            cultureChecked = True
            Dim culture As CultureInfo = CultureInfo.InstalledUICulture
            If culture.TwoLetterISOLanguageName = "fr" Then
                isFrench = True
                Return True
            End If
        Else
            Return isFrench
        End If
        Return False
    End Function

    Friend Shared Function GetAsciiBytes(ByVal text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

    Friend Shared Function GetAsciiString(ByVal data() As Byte) As String
        Return Encoding.ASCII.GetString(data)
    End Function
End Class
