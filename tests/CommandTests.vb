''' <summary>
''' The TCP command set, spoken to the running node. Each test keeps to its own ports.
''' </summary>
<Collection("Node")>
Public Class CommandTests

    <Fact>
    Public Sub KeepsAClientStateForEachClientUntilItDisconnects()
        ' colPorts is keyed by port number, so the ordered keys show that Main loaded all eight
        ' ports of the fixture's data file.
        Assert.Equal({1L, 2L, 3L, 4L, 5L, 6L, 7L, 8L}, DataMod.colPorts.Keys.OrderBy(Function(lngPort) lngPort))
        Dim First As New LineClient, Second As New LineClient
        ' A client's entry is added either by ClientConnected or by its first line through
        ' GetClientState, so waiting on the count covers both orders.
        NodeFixture.WaitFor(Function() DataMod.colClients.Count = 2)
        First.Dispose()
        ' ClientDisconnected removes the entry under the SyncLock on colClients.
        NodeFixture.WaitFor(Function() DataMod.colClients.Count = 1)
        ' A client that connects in the same second after a disconnect gets an ID of its own.
        Dim Third As New LineClient
        ' If Third got Second's ID, GetClientState would find the existing key and add nothing, so
        ' the count would stay at 1.
        NodeFixture.WaitFor(Function() DataMod.colClients.Count = 2)
        Third.Dispose()
        Second.Dispose()
        NodeFixture.WaitFor(Function() DataMod.colClients.Count = 0)
    End Sub

    <Fact>
    Public Sub AnswersNothingButLoginBeforeLogin()
        Using Client As New LineClient
            ' Before LOGIN, DoCommand answers every other line with BADCOMMAND, so this sends two
            ' errors and leaves port 2 unchanged.
            Client.Send("GPI 2 lllll", "ADD GPI")
            Assert.Equal("ERROR 1000 bad command", Client.ReadLine)
            Assert.Equal("ERROR 1000 bad command", Client.ReadLine)
            ' The word after LOGIN is ignored and LOGIN sends no reply, so the next line read
            ' answers "GPI 2".
            Client.Send("LOGIN secret", "GPI 2")
            Assert.Equal("GPI 2 hhhhh", Client.ReadLine)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheStateOfEachKind()
        Using Client As New LineClient
            ' Reading needs no subscription; lhlhl for port 1's GPO comes from the fixture's data
            ' file.
            Client.Send("LOGIN", "GPO 1", "GPI 1")
            Assert.Equal("GPO 1 lhlhl", Client.ReadLine)
            Assert.Equal("GPI 1 hhhhh", Client.ReadLine)
        End Using
    End Sub

    <Fact>
    Public Sub SetIsSentWithItsChangeMarkersToEverySubscriber()
        Using Listener As New LineClient, Sender As New LineClient
            Listener.Send("LOGIN", "ADD GPO", "GPO 3")
            Assert.Equal("GPO 3 hhhhh", Listener.ReadLine)
            ' x keeps a pin, so only pin 3 changes. A set sends no reply, so what Sender reads is
            ' the change notice it gets as a subscriber of port 3.
            Sender.Send("LOGIN", "ADD GPO 3", "GPO 3 xxlxx")
            Assert.Equal("GPO 3 hhLhh", Sender.ReadLine)
            Assert.Equal("GPO 3 hhLhh", Listener.ReadLine)
            Sender.Send("GPO 3")
            ' A plain read shows lower case; the upper-case markers appear only in change notices.
            Assert.Equal("GPO 3 hhlhh", Sender.ReadLine)
        End Using
    End Sub

    <Fact>
    Public Sub SinglePortSubscriptionHearsOnlyItsPort()
        Using OnePort As New LineClient, AllPorts As New LineClient
            OnePort.Send("LOGIN", "ADD GPI 4", "GPI 4")
            Assert.Equal("GPI 4 hhhhh", OnePort.ReadLine)
            AllPorts.Send("LOGIN", "ADD GPI", "GPI 5 lxxxx", "GPI 4 xlxxx")
            Assert.Equal("GPI 5 Lhhhh", AllPorts.ReadLine)
            Assert.Equal("GPI 4 hLhhh", AllPorts.ReadLine)
            ' OnePort never gets port 5's change, so its next line is the one for port 4.
            Assert.Equal("GPI 4 hLhhh", OnePort.ReadLine)
        End Using
    End Sub

    <Fact>
    Public Sub PulsedPinRevertsByItself()
        Using Client As New LineClient
            ' A fourth word makes DoCommand pulse each pin that is not x; with 300 the reverted
            ' notice is expected between 200 and 2000 ms later.
            Client.Send("LOGIN", "ADD GPO 6", "GPO 6 lxxxx 300")
            Dim dtStart As Date = Now
            Assert.Equal("GPO 6 Lhhhh", Client.ReadLine)
            Assert.Equal("GPO 6 Hhhhh", Client.ReadLine)
            Assert.InRange((Now - dtStart).TotalMilliseconds, 200, 2000)
        End Using
    End Sub

    <Fact>
    Public Sub AnswersErrorToBadLines()
        Using Client As New LineClient
            ' LOGIN has no reply; each of the next six lines fails its own check: no words,
            ' unknown port, pin z, duration below 1, ADD of neither GPI nor GPO, unknown command.
            Client.Send("LOGIN", "", "GPI 99", "GPI 1 hhzhh", "GPI 1 lxxxx 0", "ADD GPX", "SET 1")
            For intLine As Integer = 1 To 6
                Assert.Equal("ERROR 1000 bad command", Client.ReadLine)
            Next
            ' An error leaves the client logged in.
            Client.Send("GPI 1")
            Assert.Equal("GPI 1 hhhhh", Client.ReadLine)
        End Using
    End Sub

End Class
