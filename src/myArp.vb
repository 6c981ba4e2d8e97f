' Resolves an IPv4 address to its hardware address through Windows SendARP, returning
' hyphen-separated hex.
Imports System
Imports System.Runtime.InteropServices
Imports System.Net

Public Class myArp

    Public Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As _
     Integer, ByVal SrcIP As Integer, ByVal pMacAddr() As Byte, ByRef _
     PhyAddrLen As Integer) As Integer
    Public Shared Function GetMAC(ByVal IP As IPAddress) As String
        Dim dst As Integer
        ' Upper bound 6 gives seven bytes.
        Dim MacAddr(6) As Byte
        Dim MacAddrLen As Integer = MacAddr.Length

        dst = BitConverter.ToInt32(IP.GetAddressBytes(), 0)
        ' MacAddrLen goes ByRef so SendARP can shorten it to the bytes written.
        SendARP(dst, 0, MacAddr, MacAddrLen)
        Return BitConverter.ToString(MacAddr, 0, MacAddrLen)

    End Function 'GetMAC
End Class
