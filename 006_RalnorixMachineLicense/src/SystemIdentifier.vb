''' <summary>
''' Defines four machine identifiers, each a fixed name with a Values array of Base64 SHA-256
''' hashes: computer name, network adapter addresses, system volume serial and BIOS serial. Values
''' is recomputed on every read, so each read queries the system again. Nothing means no value is
''' available, and the validator's XML building and flattening skip that identifier.
''' </summary>
Friend Class MachineNameIdentifier
    Implements ISystemIdentifier
    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "MachineName"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Try
                Dim data() As Byte
                Dim result As String
                result = Environment.MachineName
                data = CryptoUtilities.Sha256Hash(result)
                Dim retVal(0) As String
                retVal(0) = Convert.ToBase64String(data)
                Return retVal
            Catch
                Return Nothing
            End Try
        End Get
    End Property
End Class

Friend Class NicMacIdentifier
    Implements ISystemIdentifier
    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "NICMAC"
        End Get
    End Property

    ''' <summary>
    ''' The array comes straight from AdapterInfoReader, so it can be empty or contain Nothing
    ''' entries.
    ''' </summary>
    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Dim nicLeaser As New AdapterInfoReader
            Return nicLeaser.GetActiveAdapterMACs()
        End Get
    End Property
End Class

Friend Class BiosSerialIdentifier
    Implements ISystemIdentifier
    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "BIOSSerial"
        End Get
    End Property

    ''' <summary>
    ''' The WMI query waits without a timeout. The first BIOS object with a non-null SerialNumber
    ''' supplies the value. When there is none, or an exception occurs, the getter ends without a
    ''' Return and yields Nothing.
    ''' </summary>
    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            Dim machObj As System.Management.ManagementObject
            Dim searcher As New System.Management.ManagementObjectSearcher( _
      "SELECT * FROM Win32_BIOS")
            Dim resultCollection As System.Management.ManagementObjectCollection
            Try
            searcher.Options.Timeout = _
                System.Management.ManagementOptions.InfiniteTimeout

            searcher.Options.ReturnImmediately = False

            resultCollection = searcher.Get()
                For Each machObj In resultCollection
                    Dim objName As Object = machObj.GetPropertyValue("SerialNumber")
                    If (Not (objName Is Nothing)) Then
                        Dim retVal(0) As String
                        retVal(0) = Convert.ToBase64String(CryptoUtilities.Sha256Hash(objName.ToString()))
                        Return retVal
                    End If
                Next machObj
            Catch
                'WMI issues are not critical -- don't fail license validation because of them.
            Finally
                If Not resultCollection Is Nothing Then resultCollection.Dispose()
                searcher.Dispose()
            End Try

        End Get
    End Property
End Class

Friend Class RootVolumeIdentifier
    Implements ISystemIdentifier
    Private Declare Auto Function GetVolumeInformation Lib "kernel32" (ByVal rootPath As String, _
                 ByVal volumeNameBuffer As Integer, ByVal volumeNameSize As Integer, ByRef serialNumber As Integer, _
                 ByVal maxComponentLength As Integer, ByVal fileSystemFlags As Integer, ByVal fileSystemNameBuffer As Integer, ByVal fileSystemNameSize As Integer) As Integer

    Public ReadOnly Property Name() As String Implements ISystemIdentifier.Name
        Get
            Return "RootVolumeID"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier.Values
        Get
            If Environment.SystemDirectory = "" Then Return Nothing
            ' The root of the system directory, for example "C:\" for C:\Windows.
            Dim vName As String = System.IO.Directory.GetDirectoryRoot(Environment.SystemDirectory)

            Dim vSN As Integer
            ' Only the serial number output is requested; every other buffer is passed as 0, and a
            ' non-zero result means success.
            If (GetVolumeInformation(vName, 0, 0, vSN, 0, 0, 0, 0)) Then
                ' Hex gives uppercase digits without leading zeros, for example "12ABCD"; a
                ' negative serial gives eight digits.
                Dim s As String = Hex(vSN)
                Dim retVal(0) As String
                retVal(0) = Convert.ToBase64String(CryptoUtilities.Sha256Hash(s))
                Return retVal
            End If

            Return Nothing

        End Get
    End Property
End Class
