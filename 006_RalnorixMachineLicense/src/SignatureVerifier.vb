Imports System
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Security.Cryptography.Xml

''' <summary>
''' RSA operations on license XML: wrapping a symmetric key, checking that a key string parses, and
''' verifying signatures.
''' </summary>
Friend Class SignatureVerifier

    'RSA Signature Methods
    Private Shared Function CspParams() As CspParameters
        ' Uses the machine-level key store rather than the current user's store.
        Dim parameters As New CspParameters
        parameters.Flags = CspProviderFlags.UseMachineKeyStore
        Return parameters
    End Function

    ''' <summary>
    ''' The document is encrypted under a fresh Rijndael key through cl. That key is then
    ''' RSA-encrypted with PKCS#1 v1.5 padding, because False means no OAEP. The caller always
    ''' receives the ciphertext and, through clearBytes, the raw key.
    ''' </summary>
    Public Shared Function EncryptWithPublicKey(ByVal rsaKey As String, ByVal licenseXml As XmlDocument, ByRef symmetrickey() As Byte,
                       ByRef clearBytes() As Byte) As Byte()
        Dim rsaCSP As RSACryptoServiceProvider
        Dim cipherText() As Byte
        cipherText = CryptoUtilities.cl(licenseXml, clearBytes)
        Try
            rsaCSP = New RSACryptoServiceProvider(CspParams)
            rsaCSP.FromXmlString(rsaKey)
            symmetrickey = rsaCSP.Encrypt(clearBytes, False)
            rsaCSP.Clear()
        Catch e As Exception
            'An error with the RSA key means that no encryption is performed
            symmetrickey = clearBytes
        End Try

        Return cipherText
    End Function

	''' <summary>
	''' Returns True only when the string parses as RSA key XML.
	''' </summary>
	Friend Shared Function IsValidXmlKey(ByVal rsaKey As String) As Boolean
        Dim rsaCSP As New RSACryptoServiceProvider(CspParams)
        Try
            rsaCSP.FromXmlString(rsaKey)
            rsaCSP.Clear()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks an RSA signature with SHA-1 over the GUID's 16-byte array. Any failure, including a
    ''' machineKey that is not valid Base64, returns False.
    ''' </summary>
    Public Shared Function VerifySignature(ByVal rsaKey As String, ByVal machineKey As String, ByVal dataGuid As Guid) As Boolean
        Dim rsaCSP As RSACryptoServiceProvider = Nothing
        Try
            rsaCSP = New System.Security.Cryptography.RSACryptoServiceProvider(CspParams)
            rsaCSP.FromXmlString(rsaKey)
            Dim macPart As Byte() = Convert.FromBase64String(machineKey)
            Return rsaCSP.VerifyData(dataGuid.ToByteArray(), New SHA1Managed(), macPart)
        Catch
            Return False
        Finally
            If Not rsaCSP Is Nothing Then rsaCSP.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Uses the first Signature element anywhere in the document. On success, xd becomes a new
    ''' LicenseInfo element that is not attached to the document and holds clones of the children of
    ''' the signature's first Object element, so later reads see only signed content. xd is left
    ''' untouched on a missing or invalid signature.
    ''' </summary>
    Public Shared Function VerifyLicenseSignature(ByVal rsaKey As String, ByVal licenseXml As XmlDocument, ByRef xd As XmlElement) As VerificationResult
        Dim rsaCSP As RSACryptoServiceProvider = Nothing
        Dim body As XmlElement
        Try
            'Attempt to verify only if a signature element can be found.
			body = CType(licenseXml.GetElementsByTagName("Signature").Item(0), XmlElement)
			If (body Is Nothing) Then Return VerificationResult.MissingSignature

            Dim sign As New System.Security.Cryptography.Xml.SignedXml(licenseXml)
            sign.LoadXml(body)
            rsaCSP = New RSACryptoServiceProvider(CspParams)
            rsaCSP.FromXmlString(rsaKey)

            'If key is not allowed, then either the file was incorrectly tampered with or
            'the wrong public key is being used for verification.
            Try
                If Not sign.CheckSignature(rsaCSP) Then Return VerificationResult.InvalidSignature
            Catch cryptoEx As CryptographicException
                Return VerificationResult.InvalidSignature
            End Try

            'Copy license data into verified XML element.
            xd = licenseXml.CreateElement("LicenseInfo")
            Dim child As XmlNodeList = body.GetElementsByTagName("Object").Item(0).ChildNodes
            Dim ctr As Integer
            For ctr = 0 To child.Count - 1
                xd.AppendChild(child(ctr).Clone)
            Next
            Return VerificationResult.Success

        Catch ex As Exception
            'Unknown error
            Return VerificationResult.InvalidSignature
        Finally
            If Not rsaCSP Is Nothing Then rsaCSP.Clear()
        End Try
    End Function

    Public Enum VerificationResult
        Success = 0
        MissingSignature = 1
        InvalidSignature = 2
    End Enum

End Class
