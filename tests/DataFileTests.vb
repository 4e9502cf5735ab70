''' <summary>
''' Sets port 8's states over TCP, then reads the data file back until the loop in Sub Main has
''' written them, and checks that the name and channel the fixture wrote survive the rewrite.
''' </summary>
<Collection("Node")>
Public Class DataFileTests

    <Fact>
    Public Sub SetStatesAreWrittenAndLoadedBack()
        Dim StorePort As clsStorePort = Nothing

        Using Client As New LineClient
            Client.Send("LOGIN", "GPO 8 lhhhh", "GPI 8 hlhhh")
        End Using
        NodeFixture.WaitFor(Function()
                                Try
                                    ' Index 7 is port 8 as the fixture wrote it; a read can meet a
                                    ' half-written file, so a failure counts as not yet.
                                    StorePort = DataMod.LoadData(DataMod.strDataFile).arrPortInfo(7)
                                    Return StorePort.GPOState = "lhhhh" AndAlso StorePort.GPIState = "hlhhh"
                                Catch
                                    Return False
                                End Try
                            End Function)
        ' WriteData copies the name back from the port and leaves LivewireChannel as it was
        ' loaded.
        Assert.Equal("Studio", StorePort.Name)
        Assert.Equal(102, StorePort.LivewireChannel)
    End Sub

End Class
