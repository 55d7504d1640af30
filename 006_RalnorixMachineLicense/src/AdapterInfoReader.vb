Imports System
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Reads network adapter hardware addresses through the IP Helper GetAdaptersInfo call and turns
''' each accepted one into a hashed Base64 string that serves as a machine identifier value.
''' </summary>
Friend Class AdapterInfoReader

    ''' <summary>
    ''' The buffer parameter is declared as a plain Integer, so passing 0 gives the call a null
    ''' buffer, and the call reports the size it needs through pBufOutLen.
    ''' </summary>
    Private Declare Function GetAdaptersInfo Lib "IPHLPAPI.DLL" (ByVal pAdapterInfo _
    As Integer, ByRef pBufOutLen As Integer) As Integer

    Public Function GetActiveAdapterMACs() As String()
        Dim adapters(0) As AdapterInfoNative
        Dim adapter As AdapterInfoNative = Nothing
        adapters(0) = New AdapterInfoNative
        ' lLen starts as the marshalled size of one record, which is the buffer size offered to
        ' the first call.
        Dim lLen As Integer = Marshal.SizeOf(CType(adapters(0), Object))
        ' This first call gets a null buffer, so ERROR_BUFFER_OVERFLOW means lLen now holds the
        ' byte count the call asked for.
        Dim dwStatus As Integer = GetAdaptersInfo(0, lLen)
        Const ERROR_SUCCESS As Integer = 0
        If dwStatus = ERROR_BUFFER_OVERFLOW Then
            ' The new upper bound is lLen divided by one record's size, and VB upper bounds are
            ' inclusive; for example, an lLen of exactly two records gives indexes 0 to 2.
            ReDim adapters(lLen \ Marshal.SizeOf(CType(adapters(0), Object)))
        End If

        ' This call also passes a null buffer; only its status is used, and that status sets pc.
        dwStatus = GetAdaptersInfo(0, lLen)

        ' pc is 1 on ERROR_SUCCESS and 0 otherwise; a 0 makes answers an empty array (upper bound
        ' -1), and the loop does not run.
        Dim pc As Integer = 0
        If dwStatus = ERROR_SUCCESS Then
            pc = 1
        End If

        Dim answers(pc - 1) As String
        Dim p As Integer = 0
        ' The records are converted in index order; answers(p) is Nothing for any record whose
        ' type ConvertMacToString does not accept.
        While (p < pc)
            adapter = New AdapterInfoNative
            adapter = adapters(p)

            answers(p) = ConvertMacToString(adapter)

            p = p + 1
        End While

        Return answers
    End Function

    ''' <summary>
    ''' Only Ethernet, token ring and FDDI types give a value. Each of the first AddressLength bytes
    ''' becomes two uppercase hex digits, so the bytes 00 1A 2B become "001A2B". That text is
    ''' SHA-256 hashed and Base64 encoded, which always yields 44 characters.
    ''' </summary>
    Private Function ConvertMacToString(ByVal ks As AdapterInfoNative) As String
        Dim result As New StringBuilder

        Select Case ks.Type
            Case MIB_IF_TYPE_ETHERNET, MIB_IF_TYPE_TOKENRING, MIB_IF_TYPE_FDDI
                Dim p As Integer
                For p = 0 To ks.AddressLength - 1
                    result.Append(String.Format("{0:X2}", ks.Address(p)))
                Next
                Return Convert.ToBase64String(CryptoUtilities.Sha256Hash(result.ToString()))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Managed mirror of the native adapter record with no padding between fields (Pack 1). Pointer
    ''' fields are held as 32-bit Integers, and the strings are fixed inline character buffers of
    ''' the stated sizes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Class AdapterInfoNative
        Public [Next] As Integer
        Public ComboIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
        Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_DESCRIPTION_LENGTH + 4)> _
        Public Description As String
        Public AddressLength As Integer
        ''' <summary>
        ''' The fixed buffer is 8 bytes long; only the first AddressLength bytes are read when the
        ''' address string is built.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address() As Byte
        Public Index As Integer
        Public Type As Integer
        Public DhcpEnabled As Integer
        Public CurrentIpAddressPointer As Integer
        Public IpAddressListPointer As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpMask As String
        Public Context As Integer
        Public DhcpServerPointer As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerMask As String
        Public LeaseObtainedTime As Integer
        Public LeaseExpiresTime As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsMask As String
        Public SecondaryWinsPointer As Integer
        Public SecondaryWinsIndex As Integer
        Public LeaseIndex As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsMask As String
        Public LeaseObtainedIndex As Integer
        Public HasWins As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayMask As String
        Public GatewayCount As Integer
        Public GatewayIndex As Integer
        Public Reserved As Integer
    End Class

    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const MAX_ADAPTER_ADDRESS_STRING_LENGTH As Integer = 32
    Private Const MAX_HOSTNAME_LEN As Integer = 128
    Private Const MAX_DOMAIN_NAME_LEN As Integer = 128
    Private Const MAX_SCOPE_ID_LEN As Integer = 256
    ''' <summary>
    ''' Status returned when the supplied buffer is smaller than the data; the call then writes the
    ''' needed size into the length argument.
    ''' </summary>
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
    Private Const MIB_IF_TYPE_OTHER As Integer = 1
    ''' <summary>
    ''' The interface type codes compared against AdapterInfoNative.Type in ConvertMacToString.
    ''' </summary>
    Private Const MIB_IF_TYPE_ETHERNET As Integer = 6
    Private Const MIB_IF_TYPE_TOKENRING As Integer = 9
    Private Const MIB_IF_TYPE_FDDI As Integer = 15
    Private Const MIB_IF_TYPE_PPP As Integer = 23
    Private Const MIB_IF_TYPE_LOOPBACK As Integer = 24
    Private Const MIB_IF_TYPE_SLIP As Integer = 28
End Class
