Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


''' <summary>
''' SendData only queues. A background thread sends the queue to the multicast group about every 25
''' ms.
''' </summary>
Friend Class clsUDPSend
    Inherits clsGenericPort
    Implements IDisposable
    Dim UDPMultiSocket As Sockets.UdpClient
    Dim threadSender As Threading.Thread
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Private SendLock As ReaderWriterLock = New ReaderWriterLock
    ''' <summary>
    ''' Shared by callers and the sender thread. Every access holds the writer lock of SendLock.
    ''' </summary>
    Private SendList As Queue = New Queue()
    Public strToSend As String
    Private boolAbort As Boolean = False

    ''' <summary>
    ''' The default port differs from the listener's 4012.
    ''' </summary>
    Friend Const DEFAULTMULTIPORT As Integer = 4011
    Friend Const DEFAULTMULTIADDRESS As String = "239.192.255.4"

    Friend Overrides Property PortOpen() As Boolean
        Get
            If UDPMultiSocket Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' The thread is checked, not the socket it makes, so a second open or a close
                ' right after the open finds the thread already started.
                If threadSender Is Nothing OrElse Not threadSender.IsAlive Then
                    If Value Then
                        OpenSend()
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
    Private Sub OpenSend()
        Try
            If UDPMultiSocket Is Nothing Then
                boolAbort = False
                threadSender = New Threading.Thread(AddressOf SenderThreadEntry)
                threadSender.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Settings use the listener's format, but here the address and port are the destination. The
    ''' optional third field picks the local interface used to join.
    ''' </summary>
    Protected Sub SenderThreadEntry()

        Dim arrstrSettings() As String
        Dim arrByteMsg() As Byte
        Dim UDPLocalAddress As IPAddress
        Dim ipEndPoint As IPEndPoint
        Dim UDPMultiCastAddress As IPAddress
        Dim UDPMultiCastPort As Integer

        UDPMultiCastAddress = IPAddress.Parse(DEFAULTMULTIADDRESS)
        ipEndPoint = New IPEndPoint(UDPMultiCastAddress, DEFAULTMULTIPORT)
        UDPMultiCastPort = DEFAULTMULTIPORT

        If Me.PortInfo.PortSettings <> vbNullString Then
            arrstrSettings = Me.PortInfo.PortSettings.Split(",")
            If arrstrSettings.GetUpperBound(0) > 0 Then
                If IsNumeric(arrstrSettings(1)) Then
                    Try

                        UDPMultiCastAddress = IPAddress.Parse(arrstrSettings(0))
                        UDPMultiCastPort = CInt(arrstrSettings(1))
                        If UBound(arrstrSettings) > 1 Then
                            UDPLocalAddress = IPAddress.Parse(arrstrSettings(2))
                        End If

                        ipEndPoint = New IPEndPoint(UDPMultiCastAddress, UDPMultiCastPort)
                    Catch ex As Exception
                        UDPMultiCastAddress = IPAddress.Parse(DEFAULTMULTIADDRESS)
                        ipEndPoint = New IPEndPoint(UDPMultiCastAddress, DEFAULTMULTIPORT)
                        UDPMultiCastPort = DEFAULTMULTIPORT
                    End Try
                End If
            End If
        End If

        Try
            ' Bound to the same port it sends to.
            UDPMultiSocket = New Sockets.UdpClient(UDPMultiCastPort)

            ' Without a third settings field UDPLocalAddress was never set, so the group is joined on
            ' the default interface.
            If UDPLocalAddress Is Nothing Then
                UDPMultiSocket.JoinMulticastGroup(UDPMultiCastAddress)
            Else
                UDPMultiSocket.JoinMulticastGroup(UDPMultiCastAddress, UDPLocalAddress)
            End If
        Catch ex As Exception
            ' A port in use or a failed join leaves the port closed.
            AssertDebug("UDP Send Open Error - " & ex.Message)
            If UDPMultiSocket IsNot Nothing Then UDPMultiSocket.Close()
            UDPMultiSocket = Nothing
            Exit Sub
        End Try

        Try
            AssertDebug("Starting Sending")
            While (Not boolAbort)

                Try
                    ' If the lock is not granted within 100 ms this throws, and the queue is left
                    ' for the next pass.
                    SendLock.AcquireWriterLock(100)
                    Try
                        ' The whole queue goes out in order in one pass. Each message leaves the
                        ' queue before it is sent, so one that fails is dropped and not sent again.
                        Do While SendList.Count > 0
                            arrByteMsg = SendList.Dequeue()
                            UDPMultiSocket.Send(arrByteMsg, arrByteMsg.Length, ipEndPoint)
                        Loop
                    Catch ex As Exception
                        AssertDebug("Problem")
                        strToSend = Nothing
                    Finally
                        SendLock.ReleaseWriterLock()
                    End Try
                Catch ex As Exception
                    AssertDebug("Timed Out waiting for a Writer Lock in the UDPMulticast Send")
                End Try
                ' The pause also frees the lock so SendData can queue. A message waits up to about
                ' 25 ms before it is sent.
                Threading.Thread.Sleep(25)
            End While
        Catch ex As Exception
            AssertDebug("Exiting Sender")
        End Try
    End Sub

    ''' <summary>
    ''' boolAbort is set first so the sender loop ends within one pause. Join then waits for it,
    ''' and the socket is closed after, so one that the thread made late is closed too.
    ''' </summary>
    Private Sub CloseAll()
        boolAbort = True
        If Not threadSender Is Nothing Then
            threadSender.Join()
            threadSender = Nothing
        End If
        If UDPMultiSocket IsNot Nothing Then
            Try
                UDPMultiSocket.Close()
                UDPMultiSocket = Nothing
            Catch ex As Exception
            End Try
        End If
        TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then Me.PortOpen = False
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' lngSubID is ignored; every message goes to the one group endpoint. If the lock is not
    ''' granted within 100 ms the message is dropped and only logged.
    ''' </summary>
    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Try
            SendLock.AcquireWriterLock(100)
            SendList.Enqueue(Encoding.ASCII.GetBytes(strData))
            SendLock.ReleaseWriterLock()
        Catch ex As Exception
            If SendLock.IsWriterLockHeld Then SendLock.ReleaseWriterLock()
            AssertDebug("Could Not Add to Queue")
        End Try
    End Sub

    ''' <summary>
    ''' The caller's array is queued, not copied, so changes made to it before the next pass are
    ''' what gets sent.
    ''' </summary>
    Friend Overloads Sub SendData(ByVal byteData() As Byte, Optional ByVal lngSubID As Long = -1)
        Try
            SendLock.AcquireWriterLock(100)
            SendList.Enqueue(byteData)
            SendLock.ReleaseWriterLock()
        Catch ex As Exception
            AssertDebug("Could Not Add to Queue")
        End Try
    End Sub
#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
