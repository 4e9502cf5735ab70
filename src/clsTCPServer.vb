Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Accepts TCP clients on a background thread and keeps them in collClients. Each client's SocketID
''' is the sub ID used by SendData, the connect and disconnect events and received data.
''' </summary>
Friend Class clsTCPServer
    Inherits clsGenericPort
    Implements IDisposable

    ''' <summary>
    ''' The listener is created on the listener thread, so it can still be Nothing just after Listen
    ''' returns. Until then PortOpen reads False and PortState reports not connected.
    ''' </summary>
    Private WinsockListen As TcpListener
    Private threadListener As Threading.Thread
    ''' <summary>
    ''' This is a VB Collection, so indexes run from 1. A new one is made on every Listen.
    ''' </summary>
    Private collClients As Collection
    ''' <summary>
    ''' Clients accepted, 1 to 9999 and round again. The count of clients connected could repeat
    ''' within a second after a disconnect, and give two clients one ID.
    ''' </summary>
    Private intAccepted As Integer

    'these are to keep us from trying to send data to old clients which is expensive and causes a lock on the list
    Private SendLock As New ReaderWriterLock

    Friend Event ClientConnected(ByVal lngSubID As Long)
    Friend Event ClientDisconnected(ByVal lngSubID As Long)
    'Overrides Properties
    Friend Overrides ReadOnly Property PortState As String
        Get
            If WinsockListen IsNot Nothing Then
                Return "TCPServer Listening - " & collClients.Count & " Clients Connected" & vbTab & Me.PortInfo.PortSettings
            Else
                Return "TCPServer Not Connected" & vbTab & Me.PortInfo.PortSettings
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only a change in PortSettings restarts the server, and it reopens only if it was listening
    ''' before. Other changes leave connected clients as they are.
    ''' </summary>
    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        'this is pretty simple right now - if any info changes we want to close everyone down and come back up on the new port
        Dim boolWasOpen As Boolean

        Try
            If WinsockListen IsNot Nothing Then boolWasOpen = True
            If Me.PortInfo.PortSettings <> OldInfo.PortSettings Then
                CloseAll()
                If boolWasOpen Then
                    Listen()
                End If
            End If
            TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server PortInfo Changed Error - " & Err.Description)
        End Try
    End Sub
    Friend Overrides Property PortOpen As Boolean
        Get
            If WinsockListen Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Try
                If WinsockListen Is Nothing Then
                    If Value Then
                        Listen()
                        TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
                    End If
                Else
                    If Not Value Then
                        CloseAll()
                        TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("TCP Server Set PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Private Sub Listen()
        Try
            If WinsockListen Is Nothing Then
                collClients = New Collection
                threadListener = New Threading.Thread(AddressOf ListenerThreadEntry)
                threadListener.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub ListenerThreadEntry()
        Dim newClient As TcpClient
        Dim newBytLink As clsTCPConnector
        Dim strID As String


        Try
            ' A port below 1 falls back to 8000.
            If CInt(Me.PortInfo.PortSettings) < 1 Then
                WinsockListen = New TcpListener(IPAddress.Any, 8000)

            Else
                WinsockListen = New TcpListener(IPAddress.Any, CInt(Me.PortInfo.PortSettings))
            End If

            WinsockListen.Start()
        Catch ex As Exception
            ' A port in use, or settings that are no port, leave the server closed.
            AssertDebug("TCP Server Listen Error - " & ex.Message)
            WinsockListen = Nothing
            Exit Sub
        End Try
        Try
            Do
                ' Blocks until a client connects. The Stop in CloseAll makes this throw, which
                ' ends the loop through the empty Catch so the Join in CloseAll can return.
                newClient = WinsockListen.AcceptTcpClient
                newBytLink = New clsTCPConnector
                newBytLink.ReceivedDataCallback = AddressOf Me.ClientReceivedData
                newBytLink.ClosedClientReport = AddressOf Me.ClientClosed
                newBytLink.strEOM = Me.PortInfo.PortEOM

                ' The ID is the accept time as 14 digits, with hh on the 12-hour clock, followed
                ' by the count of accepted clients. The third client gets 15 digits ending in 3.
                strID = Format(Now, "yyyyMMddhhmmss")
                intAccepted = intAccepted Mod 9999 + 1
                strID = strID & intAccepted.ToString
                newBytLink.SocketID = CLng(strID)
                ' Every use of the list holds its lock: a VB Collection is not safe to change or
                ' walk from two threads at once.
                SyncLock collClients
                    collClients.Add(newBytLink)
                End SyncLock
                ' The reader starts only once the client has its ID and is in the list, so what
                ' it sends at once is answered.
                newBytLink.AcceptConnection(newClient)

                ' Init data goes to the new client before ClientConnected is raised.
                If Me.PortInfo.PortInitData <> vbNullString Then
                    newBytLink.SendData(Me.PortInfo.PortInitData)
                End If
                TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
                RaiseEvent ClientConnected(newBytLink.SocketID)
            Loop
        Catch ex As Exception
        End Try
    End Sub
    Friend Sub ClientClosed(ByVal client As clsTCPConnector)
        Dim I As Integer

        Try
            If Not collClients Is Nothing Then
                SyncLock collClients
                    ' Walk backwards because Remove shifts later items down one index.
                    For I = collClients.Count To 1 Step -1
                        If collClients(I) Is client Then
                            collClients(I).Dispose()
                            collClients.Remove(I)
                            RaiseEvent ClientDisconnected(client.SocketID)
                        End If
                    Next
                End SyncLock
            End If
            TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server Client Closed Error - " & Err.Description)
        End Try
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Order matters here. Stopping the listener first unblocks AcceptTcpClient; joining the thread
    ''' before that would wait forever.
    ''' </summary>
    Private Sub CloseAll()
        Dim I As Integer

        If WinsockListen IsNot Nothing Then
            Try
                WinsockListen.Stop()
                WinsockListen = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not collClients Is Nothing Then
            SyncLock collClients
                For I = collClients.Count To 1 Step -1
                    collClients(I).Dispose()
                    collClients.Remove(I)
                Next
            End SyncLock
        End If
        If threadListener IsNot Nothing Then
            threadListener.Join()
            threadListener = Nothing
        End If
        TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
    End Sub
    Friend Sub ClientReceivedData(ByVal strData As String, ByVal lngID As Long)
        TripDataReceived(strData, Me.PortInfo.PortID, lngID)
    End Sub

    ''' <summary>
    ''' A sub ID above 0 sends to that client only, and an unknown ID sends nothing. -1, or any
    ''' value of 0 or less, goes to every client. A writer lock not granted within 500 ms throws,
    ''' and that is rethrown wrapped.
    ''' </summary>
    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Try
            SendLock.AcquireWriterLock(500)


            Dim Client As clsTCPConnector
            SyncLock collClients
                If lngSubID > 0 Then
                    For Each Client In collClients
                        If Client.SocketID = lngSubID Then
                            Client.SendData(strData)
                            Exit For
                        End If
                    Next
                Else
                    For Each Client In collClients
                        Client.SendData(strData)
                    Next
                End If
            End SyncLock
            SendLock.ReleaseWriterLock()
        Catch ex As Exception
            If SendLock.IsWriterLockHeld Then SendLock.ReleaseWriterLock()
            Throw New Exception("TCP Server SendData Error - " & Err.Description)
        End Try
    End Sub

    Friend Function GetClientAddress(ByVal lngID As Long) As String
        Dim Client As clsTCPConnector
        ' Returned when no client has the given ID.
        Dim strResult As String = "0.0.0.0:0"

        SyncLock collClients
            For Each Client In collClients
                If Client.SocketID = lngID Then
                    strResult = Client.GetRemoteAddress()
                    Exit For
                End If
            Next
        End SyncLock
        Return strResult
    End Function
End Class
