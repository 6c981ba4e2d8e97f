' Sends single ICMP echo requests through the Windows IP Helper API and turns the results into
' text for the form's ping list. PackageCreate must run before SendIcmp, because SendIcmp sends
' myMain.sData as the payload and uses its length as the request size. SendIcmp takes TTL and
' timeout from the form's settings, fills the caller's ICMP_ECHO_REPLY and returns the API result,
' and GetMessage turns a reply status into a label. GatherStatistics summarises the round-trip
' times and packet counters kept on myMain.
Imports System.Net
Imports System.Runtime.InteropServices


Public Class myPing


#Region "Structures"

    ''' <summary>
    ''' Mirrors the native echo reply layout, with a 250-character inline Data field appended so the
    ''' echoed payload lands inside this same structure; SendIcmp passes Marshal.SizeOf of it as the
    ''' reply size.
    ''' </summary>
    Public Structure ICMP_ECHO_REPLY
        Public Address As Integer
        Public Status As Integer
        Public RoundTripTime As Integer
        Public DataSize As Short
        Public Reserved As Short
        Public DataPtr As IntPtr
        Public Options As ICMP_OPTIONS
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=250)> Public Data As String
    End Structure

    Public Structure ICMP_OPTIONS
        Public Ttl As Byte
        Public Tos As Byte
        Public Flags As Byte
        Public OptionsSize As Byte
        Public OptionsData As IntPtr
    End Structure

#End Region


#Region "Enums"

    ''' <summary>
    ''' Error codes count up from 11000, so RequestTimedOUT is 11010 and GeneralFailure is 11050,
    ''' while Success is 0.
    ''' </summary>
    Enum ICMPStatusEnum
        Success = 0
        BufferTooSmall = (11000 + 1)
        DestinationNetUnreachable = (11000 + 2)
        DestinationHostUnreachable = (11000 + 3)
        DestinationProtocolUnreachable = (11000 + 4)
        DestinationPortUnreachable = (11000 + 5)
        NoResource = (11000 + 6)
        BadOption = (11000 + 7)
        HardwareError = (11000 + 8)
        LargePacket = (11000 + 9)
        RequestTimedOUT = (11000 + 10)
        BadRequest = (11000 + 11)
        BadROUTE = (11000 + 12)
        TtlExpiredInTransit = (11000 + 13)
        TtlExpiredInReassembly = (11000 + 14)
        Parameter = (11000 + 15)
        SourceQuench = (11000 + 16)
        OptionTooBig = (11000 + 17)
        BadDestination = (11000 + 18)
        NegotiatingIPSEC = (11000 + 32)
        GeneralFailure = (11000 + 50)
    End Enum

#End Region


#Region "Functions"

    <DllImport("iphlpapi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function IcmpCreateFile() As IntPtr
    End Function

    <DllImport("iphlpapi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function IcmpCloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the number of replies written into replyBuffer, 0 meaning none; the event handle and
    ''' the packed IPv4 address travel as Integer.
    ''' </summary>
    <DllImport("iphlpapi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function IcmpSendEcho2( _
        ByVal icmpHandle As IntPtr, _
        ByVal hEvent As Integer, _
        ByVal ApcRoutine As Integer, _
        ByVal ApcContext As Integer, _
        ByVal destinationAddress As Integer, _
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef requestData As String, _
        ByVal requestSize As Integer, _
        ByRef requestOptions As ICMP_OPTIONS, _
        ByRef replyBuffer As ICMP_ECHO_REPLY, _
        ByVal replySize As Integer, _
        ByVal timeout As Integer) As Integer
    End Function

    <DllImport("coredll.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi)> _
    Public Shared Function CreateEvent( _
        ByVal lpEventAttributes As IntPtr, _
        <MarshalAs(UnmanagedType.Bool), _
        [In]()> ByVal bManualReset As Boolean, _
        <MarshalAs(UnmanagedType.Bool), _
        [In]()> ByVal bIntialState As Boolean, _
        <MarshalAs(UnmanagedType.BStr), _
        [In]()> ByVal lpName As String) _
    As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError:=True, ExactSpelling:=True)> Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

#End Region


#Region "-=[ getStatusCode Function ]=-"

    ''' <summary>
    ''' Any value not listed, including gaps such as 11019, returns Nothing, so callers must handle
    ''' a null label.
    ''' </summary>
    Public Shared Function GetMessage(ByVal status As ICMPStatusEnum) As String
        Select Case status
            Case ICMPStatusEnum.Success
                Return "Success"
            Case ICMPStatusEnum.BufferTooSmall
                Return "Buffer Too Small"
            Case ICMPStatusEnum.DestinationNetUnreachable
                Return "Destination Net Unreachable"
            Case ICMPStatusEnum.DestinationHostUnreachable
                Return "Destination Host Unreachable"
            Case ICMPStatusEnum.DestinationProtocolUnreachable
                Return "Destination Protocol Unreachable"
            Case ICMPStatusEnum.DestinationPortUnreachable
                Return "Destination Port Unreachable"
            Case ICMPStatusEnum.NoResource
                Return "No Resources"
            Case ICMPStatusEnum.BadOption
                Return "Bad Option"
            Case ICMPStatusEnum.HardwareError
                Return "Hardware Error"
            Case ICMPStatusEnum.LargePacket
                Return "Packet Too Big"
            Case ICMPStatusEnum.RequestTimedOUT
                Return "Request Timed Out"
            Case ICMPStatusEnum.BadRequest
                Return "Bad Request"
            Case ICMPStatusEnum.BadROUTE
                Return "Bad Route"
            Case ICMPStatusEnum.TtlExpiredInTransit
                Return "TimeToLive Expired Transit"
            Case ICMPStatusEnum.TtlExpiredInReassembly
                Return "TimeToLive Expired Reassembly"
            Case ICMPStatusEnum.Parameter
                Return "Parameter Problem"
            Case ICMPStatusEnum.SourceQuench
                Return "Source Quench"
            Case ICMPStatusEnum.OptionTooBig
                Return "Option Too Big"
            Case ICMPStatusEnum.BadDestination
                Return "Bad Destination"
            Case ICMPStatusEnum.NegotiatingIPSEC
                Return "Negotiating IPSEC"
            Case ICMPStatusEnum.GeneralFailure
                Return "General Failure"
            Case Else
                Return Nothing
        End Select
    End Function

#End Region


#Region "-=[ Package ]=-"

    ''' <summary>
    ''' Builds the payload as one "x" per unit of the ping size setting, so a size of 32 gives 32
    ''' characters and a size below 1 leaves sData empty.
    ''' </summary>
    Public Shared Sub PackageCreate()
        Try
            myMain.sData = ""
            For a As Decimal = 1 To myMain.settings_ping_size.Value
                myMain.sData &= "x"
            Next
        Catch ex As Exception
            myTools.Msga("Exception: Creating package")
        End Try
    End Sub

#End Region


#Region "-=[ SendIcmp Function ]=-"

    ''' <summary>
    ''' Returns -1 when IP is Nothing or no ICMP handle opens, otherwise the IcmpSendEcho2 result;
    ''' ICMPReply is filled in place, and a fresh handle and event are opened and closed on every
    ''' call.
    ''' </summary>
    Public Shared Function SendIcmp(ByVal sender As String, ByVal seq As Integer, ByVal IP As IPAddress, ByRef ICMPReply As ICMP_ECHO_REPLY) As Integer
        Try
            If Equals(IP, Nothing) Then
                myTools.Msga("Exception: Destination unknown")
                Return -1
            End If
        Catch ex As Exception
            myTools.Msga(ex.Message)
            Return -1
        End Try
        Dim icmpHandle As IntPtr = IcmpCreateFile

        If icmpHandle = IntPtr.Zero Then
            myTools.Msga("Exception: ICMPHandle exception")
            Return -1
        End If

        Dim ReplyStatus, IPAddress As Integer, IcmpEvent As Integer
        Dim CreateEventInt As IntPtr

        IPAddress = BitConverter.ToInt32(IP.GetAddressBytes, 0)        ' Get destination IP address in Integer form
        ' Auto-reset event, initially signalled and named after the sequence number;
        ' CreateEventInt is never assigned, so it stays IntPtr.Zero.
        IcmpEvent = CInt(CreateEvent(CreateEventInt, False, True, seq.ToString))

        ' A trace uses the sequence number as TTL, so request 3 expires at the third router, which
        ' then answers; CByte throws above 255.
        If sender = "Trace" Then
            myMain.oICMPOptions.Ttl = CByte(seq)
        Else
            myMain.oICMPOptions.Ttl = Convert.ToByte(myMain.settings_ping_ttl.Value)
        End If

        ' The timeout setting is passed as milliseconds, and the request size comes from the sData
        ' length.
        ReplyStatus = IcmpSendEcho2(icmpHandle, IcmpEvent, Nothing, Nothing, IPAddress, myMain.sData, myMain.sData.Length, myMain.oICMPOptions, ICMPReply, Marshal.SizeOf(ICMPReply), Convert.ToInt32(myMain.settings_ping_timeout.Value))
        IcmpCloseHandle(icmpHandle)   ' Close the ICMP handle to prevent resource leak
        CloseHandle(New IntPtr(IcmpEvent))

        Return ReplyStatus
    End Function

#End Region


#Region "-=[ GatherStatistics Function ]=-"

    ''' <summary>
    ''' Writes the summary only when TimeArray holds at least one time, so an empty array writes
    ''' nothing.
    ''' </summary>
    Public Shared Sub GatherStatistics()
        Dim ArWhat, MinTi, MaxTi, AvgTi, SendType, RecType, LostPercent As Integer
        ArWhat = myMain.TimeArray.Count
        If ArWhat > 0 Then
            MinTi = Integer.MaxValue
            MaxTi = Integer.MinValue
            AvgTi = 0
            LostPercent = 0
            SendType = 0
            RecType = 0
            For Each i As Object In myMain.TimeArray
                SendType += i
                MinTi = CInt(Math.Min(MinTi, Val(i)))
                MaxTi = CInt(Math.Max(MaxTi, Val(i)))
            Next
            ' CInt rounds half to even: times 10, 20 and 25 sum to 55, and 55 / 3 = 18.33 gives
            ' 18, with Min 10 and Max 25.
            AvgTi = CInt(SendType / ArWhat)
            ' Loss comes from the send and receive counters, not TimeArray: 4 sent and 3 received
            ' give 1 lost and 25%.
            RecType = myMain.SendedPackages - myMain.RecievedPackages
            LostPercent = CInt(((RecType * 100) / myMain.SendedPackages))
            ' Each line goes in at index 0, so they are added in reverse and read top-down as
            ' header, counts, label, times, blank.
            myMain.PingWindow.Items.Insert(0, "")
            myMain.PingWindow.Items.Insert(0, String.Format("Min={0}ms, Max={1}ms, Avg={2}ms", MinTi.ToString, MaxTi.ToString, AvgTi.ToString))
            myMain.PingWindow.Items.Insert(0, "Approximate round trip times:")
            myMain.PingWindow.Items.Insert(0, String.Format("Sent={0}, Received={1}, Lost={2}/{3}%", myMain.SendedPackages.ToString, myMain.RecievedPackages.ToString, RecType.ToString, LostPercent.ToString))
            myMain.PingWindow.Items.Insert(0, "Ping statistics for " & myMain.DestinationHost.Text & ":")
        End If
    End Sub

#End Region

End Class
