' Builds a Wake-on-LAN magic packet, six 0xFF bytes followed by sixteen copies of a six-byte MAC,
' and broadcasts it over UDP to port 40000. PacketSend parses six hex strings into the MAC, and
' WakeUp assembles and sends the packet.
Imports Microsoft.WindowsCE.Forms
Imports System.Net.Sockets
Imports System.Net

Class MyWoL

    Public Shared Function GetPacket() As Byte()

        ' Bounds are inclusive, so this is 102 bytes: a 6-byte header plus 16 × 6.
        Dim Packet(101) As Byte
        GetPacket = Packet

    End Function

    Public Shared Sub WakeUpConnect(ByVal client As UdpClient)

        client.Connect(IPAddress.Broadcast, 40000)

    End Sub

    Public Shared Sub SubmitWOLPacket(ByVal client As UdpClient, ByVal packet As Byte())

        client.Send(packet, packet.Length)

    End Sub

    Public Shared Sub WakeUpPacketBuild(ByVal mac As Byte(), ByVal packet As Byte(), ByVal c As Integer, ByVal j As Integer)

        ' Copy c starts at c*6, so copy 1 follows the header at offset 6, and byte 5 of copy 16
        ' lands at 101, the last index.
        packet(c * 6 + j) = mac(j)

    End Sub

    Public Shared Sub PacketSend(ByVal mac1 As String, ByVal mac2 As String, ByVal mac3 As String, ByVal mac4 As String, ByVal mac5 As String, ByVal mac6 As String)

        Dim macNumber As Byte() = New Byte(5) {}

        ' Each string is read as hex, so "1A" gives 26; the Long result is narrowed to a Byte, so
        ' each part must lie between 00 and FF.
        macNumber(0) = MacConvert(mac1)
        macNumber(1) = MacConvert(mac2)
        macNumber(2) = MacConvert(mac3)
        macNumber(3) = MacConvert(mac4)
        macNumber(4) = MacConvert(mac5)
        macNumber(5) = MacConvert(mac6)

        WakeUp(macNumber)

    End Sub

    Public Shared Function MacConvert(ByVal MacToConvert As String) As Long

        Return Convert.ToInt64(MacToConvert, 16)

    End Function


    Public Shared Sub CreatePacketHeader(ByVal packet As Byte(), ByVal i As Integer)

        packet(i) = &HFF   ' FF is 255 in a byte

    End Sub

    Public Shared Sub WakeUp(ByVal mac As Byte())

        Dim client As New UdpClient()
        WakeUpConnect(client)

        Dim wolpacket As Byte() = GetPacket()

        For Offset As Integer = 0 To 5
            CreatePacketHeader(wolpacket, Offset)
        Next

        For Copy As Integer = 1 To 16
            Dim MacIndex As Integer
            For MacIndex = 0 To 5
                WakeUpPacketBuild(mac, wolpacket, Copy, MacIndex)
            Next
        Next

        SubmitWOLPacket(client, wolpacket)
        client.Close()
        MsgBox("SUCCESSFully done!!")
    End Sub

End Class
