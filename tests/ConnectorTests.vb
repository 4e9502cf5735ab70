Imports System.Collections.Concurrent

Public Class ConnectorTests

    <Fact>
    Public Sub PassesOnOneMessageAtATime()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Dim colMessages As New BlockingCollection(Of String)
        Dim strMessage As String = Nothing

        Listener.Start()
        Using Peer As New TcpClient("127.0.0.1", CType(Listener.LocalEndpoint, IPEndPoint).Port), Connector As New clsTCPConnector
            Connector.strEOM = vbLf
            Connector.SocketID = 7
            Connector.ReceivedDataCallback = Sub(strData, lngID) colMessages.Add(strData & "|" & lngID)
            Connector.AcceptConnection(Listener.AcceptTcpClient())
            Peer.NoDelay = True

            Peer.GetStream.Write(Encoding.ASCII.GetBytes("LOGIN" & vbLf & "GPI 1" & vbLf))
            Assert.True(colMessages.TryTake(strMessage, 3000))
            Assert.Equal("LOGIN" & vbLf & "|7", strMessage)
            Assert.True(colMessages.TryTake(strMessage, 3000))
            Assert.Equal("GPI 1" & vbLf & "|7", strMessage)

            Peer.GetStream.Write(Encoding.ASCII.GetBytes("GP"))
            Assert.False(colMessages.TryTake(strMessage, 200))
            Peer.GetStream.Write(Encoding.ASCII.GetBytes("O 2" & vbLf))
            Assert.True(colMessages.TryTake(strMessage, 3000))
            Assert.Equal("GPO 2" & vbLf & "|7", strMessage)
        End Using
        Listener.Stop()
    End Sub

End Class
