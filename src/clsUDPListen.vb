' Receives UDP multicast datagrams on a background thread and passes them to callbacks. Opening
' the port starts ListenerThreadEntry, which reads PortSettings as group, port and an optional
' local address, binds a UdpClient to the port, joins the group and then loops on Receive. Each
' datagram goes raw to ReceivedBytesCallback and as ASCII text to ReceivedDataCallback. When
' strEOM is set, the text is buffered and handed on as whole messages. CloseAll sets boolAbort and
' closes the socket, so the loop's blocked Receive fails and the loop ends; it then joins the
' thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Friend Class clsUDPListen
    Inherits clsGenericPort
    Implements IDisposable

    Private UDPMultiSocket As Sockets.UdpClient

    Private threadListener As Threading.Thread
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Private SendLock As ReaderWriterLock = New ReaderWriterLock
    ''' <summary>
    ''' Set by CloseAll on the caller's thread and read by the receive loop on the listener thread.
    ''' </summary>
    Private boolAbort As Boolean = False
    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, ByVal lngID As Long)
    Friend Delegate Sub ProcessReceivedBytes(ByVal arrByte() As Byte, ByVal lngID As Long)

    Friend ReceivedDataCallback As ProcessReceivedData
    Friend ReceivedBytesCallback As ProcessReceivedBytes


    Private prvtEOM As String
    ''' <summary>
    ''' Passed as the ID argument to both callbacks.
    ''' </summary>
    Private prvtSocketID As Long

    ''' <summary>
    ''' Untyped, so it takes and returns Object; the setter keeps the value as a Long through CLng.
    ''' </summary>
    Friend Property SocketID()
        Get
            Return prvtSocketID
        End Get
        Set(ByVal Value)
            prvtSocketID = CLng(Value)
        End Set
    End Property
    Friend Const DEFAULTMULTIPORT As Integer = 4012
    Friend Const DEFAULTMULTIADDRESS As String = "239.192.255.4"
    Friend Property strEOM() As String
        Get
            Return prvtEOM
        End Get
        Set(ByVal Value As String)
            prvtEOM = Value
        End Set
    End Property
    Friend Overrides Property PortOpen() As Boolean
        Get
            ' The socket is made by the listener thread, so this can read False for a moment after
            ' the port is opened.
            If UDPMultiSocket Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' The thread is checked, not the socket it makes, so a second open finds the
                ' thread already started.
                If threadListener Is Nothing OrElse Not threadListener.IsAlive Then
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
    ''' <summary>
    ''' Only starts the thread. The socket, settings and group join are all handled on that thread.
    ''' </summary>
    Private Sub Listen()
        Try
            If UDPMultiSocket Is Nothing Then
                threadListener = New Thread(AddressOf ListenerThreadEntry)
                threadListener.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub ListenerThreadEntry()
        Dim arrstrSettings() As String
        Dim boolDone As Boolean
        Dim arrByte() As Byte
        Dim intEnd As Integer
        Dim strMsg As String
        Dim intLoop As Integer
        Dim UDPLocalAddress As IPAddress
        'this is what we receive from - Important
        Dim ipEndPoint As IPEndPoint
        Dim UDPMultiCastAddress As IPAddress
        Dim UDPMultiCastPort As Integer
        Dim sbBuild As StringBuilder = New StringBuilder()

        ' Cleared on each start, so the loop runs again after an earlier CloseAll.
        boolAbort = False

        UDPMultiCastAddress = IPAddress.Parse(DEFAULTMULTIADDRESS)
        UDPLocalAddress = IPAddress.Any
        ipEndPoint = New IPEndPoint(UDPLocalAddress, DEFAULTMULTIPORT)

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

                        ipEndPoint = New IPEndPoint(UDPLocalAddress, UDPMultiCastPort)
                    Catch ex As Exception
                        ' A bad group or port puts the defaults back. A local address that was
                        ' already parsed is kept.
                        UDPMultiCastAddress = IPAddress.Parse(DEFAULTMULTIADDRESS)
                        ipEndPoint = New IPEndPoint(UDPLocalAddress, DEFAULTMULTIPORT)
                        UDPMultiCastPort = DEFAULTMULTIPORT
                    End Try
                End If
            End If
        End If


        Try
            UDPMultiSocket = New Sockets.UdpClient(UDPMultiCastPort)
            UDPMultiSocket.JoinMulticastGroup(UDPMultiCastAddress, UDPLocalAddress)

            Try
                AssertDebug("Starting Receiving")

                While (Not boolAbort)

                    Try
                        ' Receive blocks until a datagram arrives and writes the sender's endpoint
                        ' into ipEndPoint. It fails once CloseAll closes the socket.
                        arrByte = UDPMultiSocket.Receive(ipEndPoint)
                        If Not ReceivedBytesCallback Is Nothing Then
                            ReceivedBytesCallback(arrByte, SocketID)
                        End If
                        If Not ReceivedDataCallback Is Nothing Then

                            strMsg = System.Text.Encoding.ASCII.GetString(arrByte)
                            AssertDebug(strMsg)

                            ' For example, with strEOM "|" and an empty buffer, "a|b" sends "a|"
                            ' and keeps "b". A later "c|" then sends "bc|". Text with no strEOM
                            ' stays in the buffer until one arrives.
                            If strEOM <> vbNullString Then
                                Try
                                    sbBuild.Append(strMsg)
                                    strMsg = sbBuild.ToString
                                    If strMsg.Contains(strEOM) Then
                                        ' The buffer is emptied before the split, and any trailing
                                        ' part without strEOM is put back into it.
                                        sbBuild.Length = 0
                                        boolDone = False
                                        If strMsg.EndsWith(strEOM) Then
                                            boolDone = True
                                            ' A trailing strEOM is removed so that the split does
                                            ' not give an empty last piece. Every piece then gets
                                            ' strEOM added back when it is sent.
                                            strMsg = strMsg.Substring(0, strMsg.Length - strEOM.Length)
                                        End If
                                        arrstrSettings = strMsg.Split(strEOM)
                                        If Not boolDone Then
                                            intEnd = arrstrSettings.GetUpperBound(0) - 1
                                            sbBuild.Append(arrstrSettings(arrstrSettings.GetUpperBound(0)))
                                        Else
                                            intEnd = arrstrSettings.GetUpperBound(0)
                                        End If
                                        For intLoop = 0 To intEnd
                                            ReceivedDataCallback(arrstrSettings(intLoop) & strEOM, SocketID)
                                        Next
                                    End If
                                Catch ex As Exception
                                    ' A failure while framing throws away all buffered text, so
                                    ' the next message starts clean.
                                    sbBuild.Length = 0
                                End Try

                            Else
                                ReceivedDataCallback(strMsg, SocketID)
                            End If
                        End If
                    Catch ex As Exception
                        ' Reached on every failed Receive, including the one caused by CloseAll.
                        ' The While then checks boolAbort.
                        AssertDebug("NoData Found")
                    End Try
                End While
            Catch ex As Exception
                AssertDebug("Exiting Listener")
            End Try
        Catch ex As Exception
            ' A port in use or a failed join leaves the port closed.
            AssertDebug("UDP Listen Open Error - " & ex.Message)
            ' The thread ends here, so IsAlive is false and a later open tries again.
            If UDPMultiSocket IsNot Nothing Then UDPMultiSocket.Close()
            UDPMultiSocket = Nothing
        End Try

    End Sub

    Private Sub CloseAll()
        If UDPMultiSocket IsNot Nothing Then
            Try
                ' Set before the socket is closed, so the failed Receive that follows ends the
                ' loop.
                boolAbort = True
                UDPMultiSocket.Close()
                UDPMultiSocket = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not threadListener Is Nothing Then
            ' Waits until the listener thread has stopped calling the callbacks.
            threadListener.Join()
            threadListener = Nothing
        End If
        TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Goes through the PortOpen setter, which calls CloseAll only while the listener
            ' thread is alive.
            If disposing Then Me.PortOpen = False
        End If
        ' Set even when disposing is False, so a later call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already closed the port, so finalization is not needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
