Imports System.Text.RegularExpressions

'An installation code is a serial of hexadecimal groups followed by a check group, for example
'"1A2B-3C4D-5E6F-7A8B-C9D0E1F2": the check group is the first four bytes, in hexadecimal, of the
'SHA-1 hash of the serial (dashes removed, upper case) followed by the application's password.
'Only the holder of the password can make a code that checks.
Friend Class InstallationCodeChecker
    Private Const CheckLength As Integer = 8

    Private m_sCode As String
    Private m_bValid As Boolean

    ''' <summary>
    ''' Checks Code (dashes and case ignored) against the application's Password.
    ''' </summary>
    Public Sub New(ByVal Code As String, ByVal Password As String)
        If Code Is Nothing OrElse Password Is Nothing Then Return

        m_sCode = Code.Replace("-", "").Trim.ToUpper

        If Not Regex.IsMatch(m_sCode, "^[0-9A-F]{" & (CheckLength + 1).ToString & ",}$") Then Return

        Dim serial As String = m_sCode.Substring(0, m_sCode.Length - CheckLength)
        Dim hash() As Byte = CryptoUtilities.Sha1Hash(serial & Password)

        m_bValid = (m_sCode.Substring(serial.Length) = BitConverter.ToString(hash, 0, CheckLength \ 2).Replace("-", ""))
    End Sub

    ''' <summary>
    ''' True when the check group matches the serial under the password.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_bValid
        End Get
    End Property

    ''' <summary>
    ''' The code without dashes, upper case, as written into a license certificate's InstallKey.
    ''' </summary>
    Public ReadOnly Property Code() As String
        Get
            Return m_sCode
        End Get
    End Property
End Class
