''' <summary>
''' The node's shared state and its start: the GPIO ports from the data file, the TCP server and a
''' clsClientState per connected client, the multicast pair, and the command handling.
''' </summary>
Module DataMod

    ''' <summary>
    ''' What every port class offers: data in, state changes out, and data to send.
    ''' </summary>
    Friend Interface IPort
        Event DataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        Event PortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Property PortInfo() As clsPortInfo
    End Interface

    Const LWRPPORT As Integer = 93
    Const BADCOMMAND As String = "ERROR 1000 bad command"

    Friend LocalMultiIP As String = String.Empty
    ''' <summary>
    ''' Set by a change of a port's state or name. Sub Main's loop writes the data file and clears it.
    ''' </summary>
    Friend boolNeedWrite As Boolean
    Friend strDataFile As String = IO.Path.Combine(AppContext.BaseDirectory, "GPIONode.xml")
    Friend StoreData As clsStoreData

    ''' <summary>
    ''' Keyed by port number, filled once at start.
    ''' </summary>
    Friend colPorts As New Dictionary(Of Long, clsGPIOPort)
    ''' <summary>
    ''' Keyed by the TCP client's SocketID. Every access holds a SyncLock on it.
    ''' </summary>
    Friend colClients As New Dictionary(Of Long, clsClientState)

    Friend WithEvents TCPServer As clsTCPServer
    Friend UDPSend As clsUDPSend
    Friend UDPListen As clsUDPListen

    Sub Main(ByVal args() As String)
        Dim lngPort As Long = LWRPPORT

        If args.Length > 0 Then lngPort = CLng(args(0))
        StoreData = LoadData(strDataFile)
        For Each StorePort As clsStorePort In StoreData.arrPortInfo
            Dim Port As New clsGPIOPort
            Port.PortName = StorePort.Name
            Port.PortNumber = StorePort.Num
            Port.GPI = StorePort.GPIState
            Port.GPO = StorePort.GPOState
            Port.LWChannel = StorePort.LivewireChannel
            Port.SendMulticastLWCP = StorePort.SendMulticastLWCP
            Port.SendMulticastGPIO = StorePort.SendMulticastGPIO
            Port.PassThru = StorePort.PassThru
            colPorts(StorePort.Num) = Port
        Next
        ' Loading the states is no change to write back.
        boolNeedWrite = False

        LocalMultiIP = StoreData.LocalMulticastIP & ""
        If LocalMultiIP <> String.Empty AndAlso LocalMultiIP <> "0.0.0.0" Then
            UDPSend = New clsUDPSend
            UDPSend.PortInfo = New clsPortInfo With {.PortType = clsPortInfo.enumPortType.enmUDPClient, .PortSettings = clsUDPSend.DEFAULTMULTIADDRESS & "," & clsUDPSend.DEFAULTMULTIPORT & "," & LocalMultiIP}
            UDPSend.PortOpen = True
            UDPListen = New clsUDPListen
            UDPListen.PortInfo = New clsPortInfo With {.PortType = clsPortInfo.enumPortType.enmUDPServer, .PortSettings = clsUDPListen.DEFAULTMULTIADDRESS & "," & clsUDPListen.DEFAULTMULTIPORT & "," & LocalMultiIP}
            UDPListen.strEOM = vbCrLf
            UDPListen.ReceivedDataCallback = AddressOf MulticastReceivedData
            UDPListen.PortOpen = True
        End If

        TCPServer = New clsTCPServer
        TCPServer.PortInfo = New clsPortInfo With {.PortType = clsPortInfo.enumPortType.enmTCPServer, .PortSettings = lngPort.ToString, .PortEOM = vbLf}
        TCPServer.PortOpen = True

        Do
            Thread.Sleep(250)
            If boolNeedWrite Then
                boolNeedWrite = False
                WriteData()
            End If
        Loop
    End Sub

    Friend Sub AssertDebug(ByVal strMsg As String)
        Console.WriteLine(strMsg)
    End Sub

    Friend Function LoadData(ByVal strFile As String) As clsStoreData
        Using Reader As New IO.StreamReader(strFile)
            Return CType(New XmlSerializer(GetType(clsStoreData)).Deserialize(Reader), clsStoreData)
        End Using
    End Function

    ''' <summary>
    ''' Writes every port's states and name into the store as it was loaded, and the store to the
    ''' data file.
    ''' </summary>
    Friend Sub WriteData()
        Try
            For Each StorePort As clsStorePort In StoreData.arrPortInfo
                Dim Port As clsGPIOPort = colPorts(StorePort.Num)
                StorePort.GPIState = Port.GPI
                StorePort.GPOState = Port.GPO
                StorePort.Name = Port.PortName
            Next
            ' Made whole before the file is opened, so a failure leaves the old file as it was.
            Dim Stream As New IO.MemoryStream
            Dim Serializer As New XmlSerializer(GetType(clsStoreData))
            Serializer.Serialize(Stream, StoreData)
            IO.File.WriteAllBytes(strDataFile, Stream.ToArray)
        Catch exp As Exception
            AssertDebug("DataMod_WriteData Error - " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a port's new state, with its upper-case change markers, to every client subscribed to it.
    ''' </summary>
    Friend Sub SendGPIOChange(ByVal lngPort As Long, ByVal strState As String, ByVal boolIsGPO As Boolean)
        Dim arrClients() As clsClientState

        Try
            SyncLock colClients
                arrClients = colClients.Values.ToArray
            End SyncLock
            For Each Client As clsClientState In arrClients
                If Client.IsSubscribed(lngPort, boolIsGPO) Then
                    TCPServer.SendData(IIf(boolIsGPO, "GPO ", "GPI ") & lngPort & " " & strState & vbCrLf, Client.SocketID)
                End If
            Next
        Catch exp As Exception
            AssertDebug("DataMod_SendGPIOChange Error - " & exp.Message)
        End Try
    End Sub

    Friend Sub SendMulticastGPIOChange(ByVal lngChannel As Long, ByVal strState As String, ByVal boolGPIO As Boolean, ByVal boolLWCP As Boolean)
        If UDPSend Is Nothing Then Exit Sub
        If boolGPIO Then UDPSend.SendData("GPI " & lngChannel & " " & strState & vbCrLf)
        If boolLWCP Then UDPSend.SendData("event gpi " & lngChannel & " " & strState & vbCrLf)
    End Sub

    ''' <summary>
    ''' A line "GPO channel pins" from the multicast group sets the GPO of every port on that channel.
    ''' </summary>
    Private Sub MulticastReceivedData(ByVal strData As String, ByVal lngID As Long)
        Dim arrWords() As String = strData.Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim lngChannel As Long

        Try
            If arrWords.Length = 3 AndAlso arrWords(0) = "GPO" AndAlso Long.TryParse(arrWords(1), lngChannel) AndAlso IsPins(arrWords(2)) Then
                For Each Port As clsGPIOPort In colPorts.Values
                    If Port.LWChannel = lngChannel Then Port.GPO = arrWords(2)
                Next
            End If
        Catch exp As Exception
            AssertDebug("DataMod_MulticastReceivedData Error - " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A client can close before this is raised for it. The server takes it off its list before it
    ''' raises ClientDisconnected, so a state added here for a client no longer on the list is
    ''' removed again.
    ''' </summary>
    Private Sub TCPServer_ClientConnected(ByVal lngSubID As Long) Handles TCPServer.ClientConnected
        Dim strAddress As String

        Try
            GetClientState(lngSubID)
            strAddress = TCPServer.GetClientAddress(lngSubID)
            If strAddress = "0.0.0.0:0" Then RemoveClientState(lngSubID)
            AssertDebug("client " & lngSubID & " connected from " & strAddress)
        Catch exp As Exception
            AssertDebug("DataMod_ClientConnected Error - " & exp.Message)
        End Try
    End Sub

    Private Sub TCPServer_ClientDisconnected(ByVal lngSubID As Long) Handles TCPServer.ClientDisconnected
        RemoveClientState(lngSubID)
        AssertDebug("client " & lngSubID & " disconnected")
    End Sub

    Private Sub RemoveClientState(ByVal lngSubID As Long)
        SyncLock colClients
            colClients.Remove(lngSubID)
        End SyncLock
    End Sub

    Private Sub TCPServer_PortStateChanged(ByVal strState As String, ByVal lngPortID As Long) Handles TCPServer.PortStateChanged
        AssertDebug(strState)
    End Sub

    ''' <summary>
    ''' A client can send before ClientConnected is raised for it, so either one adds its state.
    ''' </summary>
    Private Function GetClientState(ByVal lngSubID As Long) As clsClientState
        SyncLock colClients
            If Not colClients.ContainsKey(lngSubID) Then
                colClients(lngSubID) = New clsClientState With {.SocketID = lngSubID}
            End If
            Return colClients(lngSubID)
        End SyncLock
    End Function

    Private Sub TCPServer_DataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long) Handles TCPServer.DataReceived
        Dim strReply As String

        Try
            strReply = DoCommand(strData.TrimEnd(ControlChars.Lf).TrimEnd(ControlChars.Cr), GetClientState(lngSubID))
            If strReply <> vbNullString Then TCPServer.SendData(strReply & vbCrLf, lngSubID)
        Catch exp As Exception
            AssertDebug("DataMod_DataReceived Error - " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Carries out one command line of a client and returns the reply, or Nothing when there is none.
    ''' </summary>
    Private Function DoCommand(ByVal strLine As String, ByVal Client As clsClientState) As String
        Dim arrWords() As String = strLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Port As clsGPIOPort
        Dim boolIsGPO As Boolean
        Dim lngDuration As Long

        If arrWords.Length = 0 Then Return BADCOMMAND
        If arrWords(0) = "LOGIN" Then
            Client.HasLoggedIn = True
            Return Nothing
        End If
        If Not Client.HasLoggedIn Then Return BADCOMMAND

        If arrWords(0) = "ADD" AndAlso arrWords.Length > 1 AndAlso arrWords.Length < 4 Then
            arrWords = arrWords.Skip(1).ToArray
            If arrWords(0) <> "GPI" And arrWords(0) <> "GPO" Then Return BADCOMMAND
            If arrWords.Length = 1 Then
                Client.AddSubscribePort(arrWords(0) = "GPO")
                Return Nothing
            End If
            Port = GetPort(arrWords(1))
            If Port Is Nothing Then Return BADCOMMAND
            Client.AddSubscribePort(Port.PortNumber, arrWords(0) = "GPO")
            Return Nothing
        End If

        If arrWords(0) <> "GPI" And arrWords(0) <> "GPO" OrElse arrWords.Length < 2 OrElse arrWords.Length > 4 Then Return BADCOMMAND
        boolIsGPO = (arrWords(0) = "GPO")
        Port = GetPort(arrWords(1))
        If Port Is Nothing Then Return BADCOMMAND
        If arrWords.Length = 2 Then Return arrWords(0) & " " & Port.PortNumber & " " & IIf(boolIsGPO, Port.GPO, Port.GPI)
        If Not IsPins(arrWords(2)) Then Return BADCOMMAND

        If arrWords.Length = 3 Then
            If boolIsGPO Then
                Port.GPO = arrWords(2)
            Else
                Port.GPI = arrWords(2)
            End If
            Return Nothing
        End If

        If Not Long.TryParse(arrWords(3), lngDuration) OrElse lngDuration < 1 Then Return BADCOMMAND
        For intPin As Integer = 0 To arrWords(2).Length - 1
            If LCase(arrWords(2)(intPin)) <> "x" Then Port.PulsePin(boolIsGPO, intPin, LCase(arrWords(2)(intPin)), lngDuration)
        Next
        Return Nothing
    End Function

    Private Function GetPort(ByVal strPort As String) As clsGPIOPort
        Dim lngPort As Long

        If Long.TryParse(strPort, lngPort) AndAlso colPorts.ContainsKey(lngPort) Then Return colPorts(lngPort)
        Return Nothing
    End Function

    ''' <summary>
    ''' One to five pins, each h, l or x (keep).
    ''' </summary>
    Private Function IsPins(ByVal strPins As String) As Boolean
        Return strPins.Length <= 5 AndAlso Not LCase(strPins) Like "*[!hlx]*"
    End Function

End Module
