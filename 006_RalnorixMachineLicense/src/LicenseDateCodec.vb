''' <summary>
''' Converts a DateTime to a base64 string and back: EncodeDate binary-serializes the date, encrypts
''' the bytes with a key derived from the given string and base64-encodes them, and DecodeDate
''' undoes those steps in reverse order. Decoding only round-trips when it gets the same key string
''' used for encoding. The nested binder limits deserialization to DateTime.
''' </summary>
Friend Class LicenseDateCodec
    Friend Shared Function EncodeDate(ByVal oo As DateTime, ByVal offen As String) As String
        Dim serialized() As Byte
        Dim serializer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim strmObject As New System.IO.MemoryStream()

        serializer.Serialize(strmObject, oo)

        strmObject.Flush()

        serialized = CryptoUtilities.Encrypt(strmObject.ToArray, CryptoUtilities.DeriveKeyBytes(offen)) 'Symmetric off-encryption

        strmObject.Close()

        Return Convert.ToBase64String(serialized)
    End Function

    Friend Shared Function DecodeDate(ByVal serialstring As String, ByVal offen As String) As DateTime
        Dim deserializer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        ' Set before Deserialize so a stream naming any type other than DateTime throws instead of
        ' being built.
        deserializer.Binder = New DateOnlyBinder()

        Dim serialized() As Byte = CryptoUtilities.Decrypt(Convert.FromBase64String(serialstring), CryptoUtilities.DeriveKeyBytes(offen))

        Dim returnobject As DateTime

        Dim strmObject As New System.IO.MemoryStream(serialized)

        ' CDate unboxes the deserialized value, which the binder has limited to a DateTime.
        returnobject = CDate(deserializer.Deserialize(strmObject))

        strmObject.Close()

        Return returnobject
    End Function

    'Only a date may be read back from the serialized data.
    Private Class DateOnlyBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(DateTime).FullName Then
                Return GetType(DateTime)
            End If
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class
End Class
