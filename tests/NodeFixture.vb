Imports System.Net.NetworkInformation
Imports System.Xml.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the node once, as the program starts it, on a copy of the shipped data file: port 1 has
''' GPO lhlhl, port 7 sends its GPI changes to Livewire channel 101, port 8 is named Studio on
''' channel 102. Multicast is opened only where the tests run with loopback alone, in the private
''' network namespace of the README's test command.
''' </summary>
Public Class NodeFixture
    Friend Const lngPort As Integer = 19393
    Friend boolMulticast As Boolean

    Public Sub New()
        Dim Store As clsStoreData = DataMod.LoadData(IO.Path.Combine(AppContext.BaseDirectory, "GPIONode.xml"))

        boolMulticast = NetworkInterface.GetAllNetworkInterfaces().All(Function(Card) Card.NetworkInterfaceType = NetworkInterfaceType.Loopback)
        If boolMulticast Then Store.LocalMulticastIP = "127.0.0.1"
        Store.arrPortInfo(0).GPOState = "lhlhl"
        Store.arrPortInfo(6).LivewireChannel = 101
        Store.arrPortInfo(6).SendMulticastLWCP = True
        Store.arrPortInfo(7).Name = "Studio"
        Store.arrPortInfo(7).LivewireChannel = 102
        DataMod.strDataFile = IO.Path.GetTempFileName()
        Using Writer As New IO.StreamWriter(DataMod.strDataFile)
            Call New XmlSerializer(GetType(clsStoreData)).Serialize(Writer, Store)
        End Using

        Dim threadNode As New Thread(Sub() DataMod.Main({lngPort.ToString}))
        threadNode.IsBackground = True
        threadNode.Start()
        WaitFor(Function()
                    Try
                        Using New TcpClient("127.0.0.1", lngPort)
                        End Using
                        Return True
                    Catch
                        Return False
                    End Try
                End Function)
    End Sub

    Friend Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim dtEnd As Date = Now.AddSeconds(5)
        Do Until Condition()
            If Now > dtEnd Then Throw New TimeoutException()
            Thread.Sleep(20)
        Loop
    End Sub
End Class

<CollectionDefinition("Node")>
Public Class NodeCollection
    Implements ICollectionFixture(Of NodeFixture)
End Class

''' <summary>
''' A client of the node, as telnet is: lines out, lines in, a read waits at most three seconds.
''' </summary>
Friend Class LineClient
    Implements IDisposable

    Private Client As New TcpClient("127.0.0.1", NodeFixture.lngPort) With {.ReceiveTimeout = 3000}
    Private Reader As New IO.StreamReader(Client.GetStream, Encoding.ASCII)

    Friend Sub Send(ByVal ParamArray arrLines() As String)
        Dim arrByte() As Byte = Encoding.ASCII.GetBytes(String.Join(vbCrLf, arrLines) & vbCrLf)
        Client.GetStream.Write(arrByte, 0, arrByte.Length)
    End Sub

    Friend Function ReadLine() As String
        Return Reader.ReadLine
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
