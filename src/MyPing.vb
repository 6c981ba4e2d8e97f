' Sends ICMP echo requests and ARP queries through the IP Helper API and turns the results into
' text and statistics for the main form. PackageCreate fills the shared payload MyMain.sData.
' SendIcmp sends that payload with options from MyMain.oICMPOptions and the settings, returns the
' API result and leaves the reply details in the caller's ICMP_ECHO_REPLY, whose Status GetMessage
' can turn into text. GatherStatistics summarises the round trip times held in MyMain.TimeArray
' together with the form's sent and received counters. GetMAC resolves an IPv4 address to a
' hardware address with SendARP.
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Class MyPing

#Region "Declarations"

    ' ICMP ECHO Reply structure
    Public Structure ICMP_ECHO_REPLY
        ''' <summary>
        ''' Field order and sizes follow the IP Helper reply layout that IcmpSendEcho2 fills in, so
        ''' fields must not be reordered or resized; MyTools.ToIPAddress turns an integer address
        ''' such as this one back into an IPAddress.
        ''' </summary>
        Public Address As Integer             ' Replying address
        Public Status As Integer              ' Reply IP status
        Public RoundTripTime As Integer       ' RTT in milliseconds
        Public DataSize As Short              ' Reply IP data size
        Public Reserved As Short              ' Unknown usage
        Public DataPtr As IntPtr              ' Pointer to returned data buffer
        Public Options As ICMP_OPTIONS         ' Reply options
        ''' <summary>
        ''' SendIcmp passes Marshal.SizeOf of the whole structure as the reply buffer size, so this
        ''' inline 250-character field is the room the buffer has beyond the fixed fields.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=250)> _
        Public Data As String          ' String of data contained in the reply packet
    End Structure

    ' ICMP Options structure
    Public Structure ICMP_OPTIONS
        Public Ttl As Byte              ' Time To Live (used by traceroute)
        Public Tos As Byte              ' Type Of Service (usually 0)
        Public Flags As Byte            ' IP header flags (usually 0)
        Public OptionsSize As Byte      ' Size of options data (usually 0, max 40)
        Public OptionsData As IntPtr    ' Options data buffer
    End Structure

    ' SECURITY_ATTRIBUTES structure
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Long
        Public lpSecurityDescriptor As Long
        Public bInheritHandle As Long
    End Structure

    ' ICMP STATUS-------------------------------------------------------------------------------------
    Public Enum ICMPStatusEnum

        ''' <summary>
        ''' These are the IP Helper status codes reported in a reply's Status field, so they must
        ''' keep these exact values for casts from that field and for GetMessage to match.
        ''' </summary>
        Success = 0
        BufferTooSmall = 11001
        DestinationNetUnreachable = 11002
        DestinationHostUnreachable = 11003
        DestinationProtocolUnreachable = 11004
        DestinationPortUnreachable = 11005
        NoResource = 11006
        BadOption = 11007
        HardwareError = 11008
        LargePacket = 11009
        RequestTimedOUT = 11010
        BadRequest = 11011
        BadROUTE = 11012
        TtlExpiredInTransit = 11013
        TtlExpiredInReassembly = 11014
        Parameter = 11015
        SourceQuench = 11016
        OptionTooBig = 11017
        BadDestination = 11018
        NegotiatingIPSEC = 11032
        GeneralFailure = 11050

    End Enum

#End Region

    ' ICMP STATUS MESSAGE FUNCTION--------------------------------------------------------------------
    Public Shared Function GetMessage(ByVal status As ICMPStatusEnum) As String

        ' Each listed status maps to a fixed phrase; a number not in the enum falls to Case Else
        ' and yields Nothing, so callers must allow for a missing message.
        Select Case status

            Case ICMPStatusEnum.Success                     'IP_SUCCESS                     
                Return "Success"
            Case ICMPStatusEnum.BufferTooSmall              'IP_BUF_TOO_SMALL              
                Return "Buffer Too Small"
            Case ICMPStatusEnum.DestinationNetUnreachable   'IP_DEST_NET_UNREACHABLE       
                Return "Destination Net Unreachable"
            Case ICMPStatusEnum.DestinationHostUnreachable  'IP_DEST_HOST_UNREACHABLE      
                Return "Destination Host Unreachable"
            Case ICMPStatusEnum.DestinationProtocolUnreachable 'IP_DEST_PROT_UNREACHABLE     
                Return "Destination Protocol Unreachable"
            Case ICMPStatusEnum.DestinationPortUnreachable  'IP_DEST_PORT_UNREACHABLE      
                Return "Destination Port Unreachable"
            Case ICMPStatusEnum.NoResource                  'IP_NO_RESOURCES               
                Return "No Resources"
            Case ICMPStatusEnum.BadOption                   'IP_BAD_OPTION                 
                Return "Bad Option"
            Case ICMPStatusEnum.HardwareError               'IP_HW_ERROR                   
                Return "Hardware Error"
            Case ICMPStatusEnum.LargePacket                 'IP_PACKET_TOO_BIG             
                Return "Packet Too Big"
            Case ICMPStatusEnum.RequestTimedOUT             'IP_REQ_TIMED_OUT              
                Return "Request Timed Out"
            Case ICMPStatusEnum.BadRequest                  'IP_BAD_REQ                    
                Return "Bad Request"
            Case ICMPStatusEnum.BadROUTE                    'IP_BAD_ROUTE                  
                Return "Bad Route"
            Case ICMPStatusEnum.TtlExpiredInTransit         'IP_TTL_EXPIRED_TRANSIT        
                Return "TimeToLive Expired Transit"
            Case ICMPStatusEnum.TtlExpiredInReassembly      'IP_TTL_EXPIRED_REASSEMBLY     
                Return "TimeToLive Expired Reassembly"
            Case ICMPStatusEnum.Parameter                   'IP_PARAM_PROBLEM              
                Return "Parameter Problem"
            Case ICMPStatusEnum.SourceQuench                'IP_SOURCE_QUENCH              
                Return "Source Quench"
            Case ICMPStatusEnum.OptionTooBig                'IP_OPTION_TOO_BIG             
                Return "Option Too Big"
            Case ICMPStatusEnum.BadDestination              'IP_BAD_DESTINATION            
                Return "Bad Destination"
            Case ICMPStatusEnum.NegotiatingIPSEC            'IP_NEGOTIATING_IPSEC          
                Return "Negotiating IPSEC"
            Case ICMPStatusEnum.GeneralFailure              'IP_GENERAL_FAILURE            
                Return "General Failure"
            Case Else
                Return Nothing

        End Select

    End Function

    ' ICMP REMOTE COMPUTER ARP RESPONSE--------------------------------------------------------------
    Public Shared Function GetMAC(ByVal IP As IPAddress, ByVal Iface As IPAddress) As String

        Dim intRemote As Int32
        Dim intLocal As Int32
        Dim MACAdr As Byte()
        Dim MACSize As Integer

        ' VB array bounds are inclusive, so this allocates seven bytes and MACSize starts at 7;
        ' SendARP sets MACSize to the number of bytes it wrote, so only those are formatted.
        ReDim MACAdr(6)

        MACSize = MACAdr.Length
        intRemote = BitConverter.ToInt32(IP.GetAddressBytes, 0)
        intLocal = BitConverter.ToInt32(Iface.GetAddressBytes, 0)

        ' A result of 0 means SendARP found the MAC, which BitConverter.ToString renders as
        ' hyphenated hex such as 00-1A-2B-3C-4D-5E; any other result gives Nothing.
        If SendARP(intRemote, 0, MACAdr, MACSize) = 0 Then
            Return BitConverter.ToString(MACAdr, 0, MACSize)
        Else
            Return Nothing
        End If

    End Function

    ' PACKAGE-----------------------------------------------------------------------------------------
    Public Shared Sub PackageCreate()

        Dim intCounter As Decimal
        Try
            ' The payload is rebuilt on each call with one "x" per unit of the size setting, so 32
            ' gives a 32-character string and 0 an empty one. SendIcmp sends whatever is here, so
            ' this must run after the size changes and before pinging.
            MyMain.sData = ""
            For intCounter = 1 To MyMain.settings_ping_size.Value()
                MyMain.sData &= "x"
            Next
        Catch ex As Exception
            MyTools.Msga("Exception: Creating package")
        End Try

    End Sub

    ' ICMP WRAPPER -----------------------------------------------------------------------------------
    Private Declare Function IcmpCreateFile Lib "iphlpapi.dll" () As IntPtr

    Private Declare Function IcmpCloseHandle Lib "iphlpapi.dll" (ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' requestData is marshaled by reference as a byte string, and requestSize comes from the same
    ''' string's length; the Int32 result is handed back by SendIcmp unchanged, and the reply
    ''' fields, including Status, land in replyBuffer.
    ''' </summary>
    Private Declare Function IcmpSendEcho2 Lib "iphlpapi.dll" (ByVal icmpHandle As IntPtr, ByVal hEvent As Int32, _
            ByVal ApcRoutine As Int32, ByVal ApcContext As Int32, ByVal destinationAddress As Int32, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef requestData As String, ByVal requestSize As Int32, _
            ByRef requestOptions As ICMP_OPTIONS, ByRef replyBuffer As ICMP_ECHO_REPLY, _
            ByVal replySize As Int32, ByVal timeout As Int32) As Int32

    ' ICMP SEND ECHO REQUEST--------------------------------------------------------------------------
    Public Shared Function SendIcmp(ByVal sender As String, ByVal seq As Integer, ByVal IP As IPAddress, ByRef ICMPReply As ICMP_ECHO_REPLY) As Integer

        Dim intIP As Integer
        ' The event name is built from seq, so seq 3 gives "3PingBox2" and each sequence number
        ' gets its own named, auto-reset, initially signaled event.
        Dim lngPingEventHandle As Int32
        Dim hndICMP As IntPtr
        Dim lngReply As Integer
        Dim objSecurity As SECURITY_ATTRIBUTES

        objSecurity.nLength = Marshal.SizeOf(objSecurity)
        objSecurity.lpSecurityDescriptor = 0
        objSecurity.bInheritHandle = 0
        ' Call function
        hndICMP = IcmpCreateFile

        'Check for valid handle
        If hndICMP = 0 Then
            ' A zero handle means IcmpCreateFile failed; -1 is returned before the event exists,
            ' so nothing needs closing on this path, and callers must treat -1 apart from the echo
            ' result.
            MyTools.Msga("Exception: ICMPHandle exception")
            Return -1
        End If

        ' Convert IP address to Integer value for ICMP functions
        intIP = BitConverter.ToInt32(IP.GetAddressBytes, 0)

        ' Create event to determine when ping times out
        lngPingEventHandle = CreateEvent(objSecurity, False, True, seq.ToString & "PingBox2")

        ' Populate ICMP request options structure
        If sender = "Trace" Then
            ' A trace uses its sequence number as TTL, so with seq 3 the request expires at the
            ' third router, which answers with TtlExpiredInTransit, unless the destination is
            ' nearer.
            MyMain.oICMPOptions.Ttl = seq
        Else
            MyMain.oICMPOptions.Ttl = MyMain.settings_ping_ttl.Value
        End If

        ' Send the ping
        lngReply = IcmpSendEcho2(hndICMP, lngPingEventHandle, 0, 0, intIP, MyMain.sData, _
            MyMain.sData.Length(), MyMain.oICMPOptions, ICMPReply, Marshal.SizeOf(ICMPReply), Convert.ToInt32(MyMain.settings_ping_timeout.Value))

        ' Close the handles
        IcmpCloseHandle(hndICMP)
        ' Each call opens and releases its own ICMP handle and event.
        CloseHandle(lngPingEventHandle)

        ' Return the status code
        Return lngReply

    End Function

    ' ICMP COLLECT STATISTICS-------------------------------------------------------------------------
    Public Shared Sub GatherStatistics()

        ' With no collected times the sub adds nothing to the list.
        Dim TimeArrayCount As Integer = MyMain.TimeArray.Count()
        Dim pingMin As Integer
        Dim pingMax As Integer
        Dim pingAvg As Integer
        Dim pingLoss As Integer
        Dim pingSum As Integer
        Dim pingLostPercent As Integer
        Dim pingTime As Integer

        If TimeArrayCount > 0 Then
            pingMin = Integer.MaxValue
            pingMax = Integer.MinValue
            pingAvg = 0
            pingLostPercent = 0
            pingSum = 0
            pingLoss = 0

            For Each pingTime In MyMain.TimeArray
                pingSum += pingTime
                pingMin = Math.Min(pingMin, pingTime)
                pingMax = Math.Max(pingMax, pingTime)
            Next

            ' VB's / divides as Double and CInt rounds half to even: times 10, 20 and 31 give 61/3
            ' = 20.33, so Avg=20, and an exact 20.5 would also give 20.
            pingAvg = CInt(pingSum / TimeArrayCount)
            ' Loss comes from the sent and received counters rather than from TimeArray: 4 sent
            ' and 3 received give Lost=1 and 100/4 = 25%.
            pingLoss = MyMain.SendedPackages - MyMain.RecievedPackages
            pingLostPercent = CInt((pingLoss * 100) / MyMain.SendedPackages)

            ' Show the statistics in the ping list
            MyMain.PingWindow.Items.Insert(0, "")
            ' Every line is inserted at index 0, so they read bottom-up: the header inserted last
            ' ends on top, then the counts, the round-trip heading, this line and a blank line.
            MyMain.PingWindow.Items.Insert(0, String.Format("Min={0}ms, Max={1}ms, Avg={2}ms", pingMin.ToString, pingMax.ToString, pingAvg.ToString))
            MyMain.PingWindow.Items.Insert(0, "Approximate round trip times:")
            MyMain.PingWindow.Items.Insert(0, String.Format("Sent={0}, Received={1}, Lost={2}/{3}%", MyMain.SendedPackages.ToString, MyMain.RecievedPackages.ToString, pingLoss.ToString, pingLostPercent.ToString))
            ' GetHostIP("Single") re-resolves the destination text and, as a side effect, rewrites
            ' the form's address boxes.
            MyMain.PingWindow.Items.Insert(0, "Ping statistics for " & MyTools.GetHostIP("Single") & ":")
        End If

    End Sub

    ' ARP WIN WRAPPER --------------------------------------------------------------------------------
    Private Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As Int32, ByVal SrcIP As Int32, _
        ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Integer) As Integer

    ''' <summary>
    ''' SendIcmp passes a SECURITY_ATTRIBUTES, so its call binds to this overload, which hands it on by
    ''' pointer. The name is marshaled as a BStr.
    ''' </summary>
    Private Declare Function CreateEvent Lib "coredll.dll" (ByRef lpEventAttributes As SECURITY_ATTRIBUTES, _
        <[In]()> <MarshalAs(UnmanagedType.Bool)> ByVal bManualReset As Boolean, _
        <[In]()> <MarshalAs(UnmanagedType.Bool)> ByVal bInitialState As Boolean, _
        <[In]()> <MarshalAs(UnmanagedType.BStr)> ByVal lpName As String) As IntPtr

    Private Declare Function CreateEvent Lib "coredll.dll" (ByVal lpEventAttributes As Long, _
    ByVal bManualReset As Long, ByVal bInitialState As Long, ByVal lpName As String) As Long

    Private Declare Function CloseHandle Lib "coredll.dll" (ByVal hObject As IntPtr) As Boolean

    ' END--------------------------------------------------------------------------------------------

End Class
