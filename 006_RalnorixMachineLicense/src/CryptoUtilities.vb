Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Friend Class CryptoUtilities
    Private Shared cachedBytes() As Byte

    ''' <summary>
    ''' Takes the 20-byte SHA-1 digest of the ASCII text and copies bytes 2 through 17, giving a
    ''' 16-byte key; the same text always yields the same key.
    ''' </summary>
    Friend Shared Function DeriveKeyBytes(ByVal text As String) As Byte()
        Dim key(15) As Byte
        Dim hash() As Byte = Sha1Hash(text)
        Array.Copy(hash, 2, key, 0, 16)
        Return key
    End Function

    ''' <summary>
    ''' The text is hashed as ASCII, and Encoding.ASCII turns non-ASCII characters into '?'; for
    ''' example, "é" and "è" hash the same.
    ''' </summary>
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

    ''' <summary>
    ''' The answer is cached in Static locals after the first call. It checks InstalledUICulture,
    ''' which is the operating system's install language, not the current thread's culture.
    ''' </summary>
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

    'Symmetric encryption (Rijndael, CBC) under a 16-byte key; the random IV leads the result.
    Friend Shared Function Encrypt(ByVal data() As Byte, ByVal key() As Byte) As Byte()
        Dim cipher As New RijndaelManaged
        cipher.Key = key
        cipher.GenerateIV()
        Dim iv() As Byte = cipher.IV
        Dim body() As Byte = cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
        cipher.Clear()
        ' Layout is the IV followed by the ciphertext. Decrypt depends on this order to take the
        ' IV back off the front.
        Dim result(iv.Length + body.Length - 1) As Byte
        iv.CopyTo(result, 0)
        body.CopyTo(result, iv.Length)
        Return result
    End Function

    'Reverses Encrypt; a wrong key or altered data throws a CryptographicException.
    Friend Shared Function Decrypt(ByVal data() As Byte, ByVal key() As Byte) As Byte()
        Dim cipher As New RijndaelManaged
        cipher.Key = key
        ' The IV length comes from the block size; the default 128-bit block gives 128 \ 8 = 16
        ' bytes, taken from the start of data.
        Dim iv(cipher.BlockSize \ 8 - 1) As Byte
        Array.Copy(data, iv, iv.Length)
        cipher.IV = iv
        ' Only the bytes after the IV are decrypted.
        Dim result() As Byte = cipher.CreateDecryptor().TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
        cipher.Clear()
        Return result
    End Function

    'Encrypts the text form of a GUID given as bytes: the mac part of a "D" runtime key.
    Friend Shared Function fs(ByVal guidBytes() As Byte, ByVal key() As Byte) As Byte()
        Return Encrypt(GetAsciiBytes(New Guid(guidBytes).ToString), key)
    End Function

    'Encrypts the document under a new symmetric key, which is handed back in clearBytes.
    Friend Shared Function cl(ByVal licenseXml As System.Xml.XmlDocument, ByRef clearBytes() As Byte) As Byte()
        ' This cipher instance only produces the 128-bit key and is cleared before use. Encrypt
        ' builds its own instance with a fresh IV and encrypts the UTF-8 bytes of OuterXml.
        Dim cipher As New RijndaelManaged
        cipher.KeySize = 128
        cipher.GenerateKey()
        clearBytes = cipher.Key
        cipher.Clear()
        Return Encrypt(Encoding.UTF8.GetBytes(licenseXml.OuterXml), clearBytes)
    End Function

    ''' <summary>
    ''' ASCII is the encoding used for every hash and key derivation in this class.
    ''' </summary>
    Friend Shared Function GetAsciiBytes(ByVal text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

    Friend Shared Function GetAsciiString(ByVal data() As Byte) As String
        Return Encoding.ASCII.GetString(data)
    End Function
End Class
