''' <summary>
''' One client accepted by clsTCPServer. A background thread reads what the client sends and passes
''' it to ReceivedDataCallback as ASCII text, one message at a time when strEOM is set.
''' </summary>
Friend Class clsTCPConnector
    Implements IDisposable

    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, ByVal lngID As Long)
    Friend Delegate Sub ReportClosedClient(ByVal client As clsTCPConnector)

    Friend ReceivedDataCallback As ProcessReceivedData
    Friend ClosedClientReport As ReportClosedClient

    Friend strEOM As String
    Friend SocketID As Long

    Private Client As TcpClient
    Private threadReader As Thread
    ''' <summary>
    ''' 1 once the connection is disposed or reported closed, so ClosedClientReport is called once
    ''' and never after Dispose.
    ''' </summary>
    Private intClosed As Integer

    Friend Sub AcceptConnection(ByVal newClient As TcpClient)
        Client = newClient
        threadReader = New Thread(AddressOf ReaderThreadEntry)
        threadReader.IsBackground = True
        threadReader.Start()
    End Sub

    ''' <summary>
    ''' With strEOM set, text is kept until it holds the marker, and each message is passed on with
    ''' the marker added back; the rest waits for the next read.
    ''' </summary>
    Private Sub ReaderThreadEntry()
        Dim arrByte(4095) As Byte
        Dim intRead As Integer
        Dim strBuffer As String = String.Empty
        Dim intEnd As Integer

        Try
            Do
                intRead = Client.GetStream.Read(arrByte, 0, arrByte.Length)
                If intRead = 0 Then Exit Do
                If strEOM = vbNullString Then
                    ReceivedDataCallback(Encoding.ASCII.GetString(arrByte, 0, intRead), SocketID)
                Else
                    strBuffer &= Encoding.ASCII.GetString(arrByte, 0, intRead)
                    intEnd = strBuffer.IndexOf(strEOM, StringComparison.Ordinal)
                    Do While intEnd > -1
                        ReceivedDataCallback(strBuffer.Substring(0, intEnd) & strEOM, SocketID)
                        strBuffer = strBuffer.Substring(intEnd + strEOM.Length)
                        intEnd = strBuffer.IndexOf(strEOM, StringComparison.Ordinal)
                    Loop
                End If
            Loop
        Catch exp As Exception
            If intClosed = 0 Then AssertDebug("clsTCPConnector_Read Error - " & exp.Message)
        End Try

        Try
            If Interlocked.Exchange(intClosed, 1) = 0 Then ClosedClientReport(Me)
        Catch exp As Exception
            AssertDebug("clsTCPConnector_ClosedClientReport Error - " & exp.Message)
        End Try
    End Sub

    Friend Sub SendData(ByVal strData As String)
        Try
            Dim arrByte() As Byte = Encoding.ASCII.GetBytes(strData)
            Client.GetStream.Write(arrByte, 0, arrByte.Length)
        Catch exp As Exception
            AssertDebug("clsTCPConnector_SendData Error - " & exp.Message)
        End Try
    End Sub

    Friend Function GetRemoteAddress() As String
        Try
            Return Client.Client.RemoteEndPoint.ToString
        Catch exp As Exception
            AssertDebug("clsTCPConnector_GetRemoteAddress Error - " & exp.Message)
            Return "0.0.0.0:0"
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection without waiting for the reader, whose read then fails and ends it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Interlocked.Exchange(intClosed, 1)
        Try
            Client.Close()
        Catch exp As Exception
            AssertDebug("clsTCPConnector_Dispose Error - " & exp.Message)
        End Try
    End Sub

End Class
