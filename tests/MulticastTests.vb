''' <summary>
''' Needs the private network namespace of the README's test command, where the node opens its
''' multicast pair on loopback.
''' </summary>
<Collection("Node")>
Public Class MulticastTests
    Private Fixture As NodeFixture

    Public Sub New(ByVal Fixture As NodeFixture)
        Me.Fixture = Fixture
        Assert.True(Fixture.boolMulticast, "multicast runs only in the README's test command (unshare -n)")
    End Sub

    ''' <summary>
    ''' clsUDPSend holds port 4011, so a raw socket reads what it sends; the IP and UDP headers are
    ''' stripped.
    ''' </summary>
    <Fact>
    Public Sub GPIChangeOfAChannelPortIsSentInBothForms()
        Dim colSeen As New List(Of String)
        Dim arrByte(2047) As Byte

        Using Raw As New Socket(AddressFamily.InterNetwork, SocketType.Raw, ProtocolType.Udp), Client As New LineClient
            Raw.ReceiveTimeout = 3000
            ' A message too big for one datagram fails alone and blocks none after it.
            DataMod.UDPSend.SendData(New String("x"c, 70000))
            Client.Send("LOGIN", "GPI 3 xxxxl", "GPI 7 xlxxx")
            Do Until colSeen.Contains("event gpi 101 hLhhh" & vbCrLf)
                Dim intRead As Integer = Raw.Receive(arrByte)
                Dim intHeader As Integer = (arrByte(0) And 15) * 4
                If arrByte(intHeader + 2) * 256 + arrByte(intHeader + 3) = 4011 Then
                    colSeen.Add(Encoding.ASCII.GetString(arrByte, intHeader + 8, intRead - intHeader - 8))
                End If
            Loop
        End Using
        Assert.Contains("GPI 101 hLhhh" & vbCrLf, colSeen)
        ' Port 3 has no channel and sends nothing.
        Assert.All(colSeen, Sub(strSeen) Assert.Contains(" 101 ", strSeen))
    End Sub

    <Fact>
    Public Sub ChannelGPOCommandSetsThePortsOnThatChannel()
        Using Client As New LineClient, Sender As New UdpClient
            Client.Send("LOGIN", "ADD GPO 7", "GPO 7")
            Assert.Equal("GPO 7 hhhhh", Client.ReadLine)
            Sender.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes)
            Dim arrByte() As Byte = Encoding.ASCII.GetBytes("GPO 101 llhhl" & vbCrLf)
            Sender.Send(arrByte, arrByte.Length, "239.192.255.4", 4012)
            Assert.Equal("GPO 7 LLhhL", Client.ReadLine)
        End Using
    End Sub

    ''' <summary>
    ''' A disposed port frees its UDP port.
    ''' </summary>
    <Fact>
    Public Sub PortsFreeTheirUDPPortWhenDisposed()
        Dim Sender As New clsUDPSend With {.PortInfo = New clsPortInfo With {.PortSettings = "239.192.255.4,4021,127.0.0.1"}}
        Dim Listener As New clsUDPListen With {.PortInfo = New clsPortInfo With {.PortSettings = "239.192.255.4,4022,127.0.0.1"}}

        Sender.PortOpen = True
        Listener.PortOpen = True
        NodeFixture.WaitFor(Function() Sender.PortOpen AndAlso Listener.PortOpen)
        Sender.Dispose()
        Listener.Dispose()
        Using SendPort As New UdpClient(4021), ListenPort As New UdpClient(4022)
        End Using
    End Sub

    ''' <summary>
    ''' The node's own sender holds 4011, and 127.0.0.1 is no group: both ports stay closed, and the
    ''' process runs on.
    ''' </summary>
    <Fact>
    Public Sub PortsThatCannotOpenReportClosed()
        Dim Sender As New clsUDPSend With {.PortInfo = New clsPortInfo With {.PortSettings = "239.192.255.4,4011,127.0.0.1"}}
        Dim Listener As New clsUDPListen With {.PortInfo = New clsPortInfo With {.PortSettings = "127.0.0.1,4023"}}

        Sender.PortOpen = True
        Listener.PortOpen = True
        Thread.Sleep(500)
        Assert.False(Sender.PortOpen)
        Assert.False(Listener.PortOpen)
    End Sub

End Class
