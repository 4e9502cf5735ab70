Imports System.Collections.Concurrent

Public Class ConnectorTests

    <Fact>
    Public Sub PassesOnOneMessageAtATime()
        ' Port 0 lets the system pick a free port, read back from LocalEndpoint.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Dim colMessages As New BlockingCollection(Of String)
        Dim strMessage As String = Nothing

        Listener.Start()
        Using Peer As New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port), Connector As New clsTCPConnector
            Connector.strEOM = vbLf
            Connector.SocketID = 7
            ' The ID is appended so each message also shows that SocketID is passed on.
            Connector.ReceivedDataCallback = Sub(strData, lngID) colMessages.Add(strData & "|" & lngID)
            Connector.AcceptConnection(Listener.AcceptTcpClient())
            Peer.NoDelay = True

            ' Two messages in one write are split at each vbLf, with the marker kept on each.
            Peer.GetStream.Write(Encoding.ASCII.GetBytes("LOGIN" & vbLf & "GPI 1" & vbLf))
            Assert.True(colMessages.TryTake(strMessage, 3000))
            Assert.Equal("LOGIN" & vbLf & "|7", strMessage)
            Assert.True(colMessages.TryTake(strMessage, 3000))
            Assert.Equal("GPI 1" & vbLf & "|7", strMessage)

            Peer.GetStream.Write(Encoding.ASCII.GetBytes("GP"))
            ' Without a marker the fragment stays in strBuffer and nothing is passed on.
            Assert.False(colMessages.TryTake(strMessage, 200))
            Peer.GetStream.Write(Encoding.ASCII.GetBytes("O 2" & vbLf))
            Assert.True(colMessages.TryTake(strMessage, 3000))
            ' The held "GP" is joined with the next read into one message.
            Assert.Equal("GPO 2" & vbLf & "|7", strMessage)
        End Using
        Listener.Stop()
    End Sub

    ''' <summary>
    ''' A port already taken leaves the server closed, and the process running.
    ''' </summary>
    <Fact>
    Public Sub ServerOnAPortInUseReportsClosed()
        Dim Listener As New TcpListener(IPAddress.Any, 0)

        Listener.Start()
        ' Listener already holds this port on every address, so the server's bind cannot succeed.
        Dim Server As New clsTCPServer With {.PortInfo = New clsPortInfo With {.PortSettings = CType(Listener.LocalEndpoint, IPEndPoint).Port.ToString}}
        Server.PortOpen = True
        Thread.Sleep(500)
        ' After the wait the server is expected to report itself closed.
        Assert.False(Server.PortOpen)
        Listener.Stop()
    End Sub

End Class
