''' <summary>
''' Ethernet discovery, pointed at this machine, of a DI-710 at 127.0.0.2 and a DI-718Bx at
''' 127.0.0.3.
''' </summary>
Public Class DiscoveryTests
    Implements IDisposable

    Private ReadOnly _StandIns As New List(Of StandIn)

    Public Sub New()
        ' Discovery requests go to loopback, where the responder listens on port 30718.
        Pribero.My.MySettings.Default("DiscoveryBroadcastAddress") = "127.0.0.1"
        _StandIns.Add(StandIn.AtAddress("DI-710", "127.0.0.2", "SN710D01"))
        _StandIns.Add(StandIn.AtAddress("DI-718Bx", "127.0.0.3", "SN719D01"))
        ' The responder replies from each instrument's own address, which is how discovery learns
        ' both IP and hardware address.
        _StandIns.Add(StandIn.Responder("127.0.0.2=00:80:A3:00:00:02", "127.0.0.3=00:80:A3:00:00:03"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each standIn As StandIn In _StandIns
            standIn.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub DiscoverAllFindsBothInstruments()
        ' Sorting by IP address fixes the order, so the asserts below can compare whole sequences.
        Dim found = Discovery.DiscoverAll().Cast(Of TCPConnection).OrderBy(Function(c) c.IPAddress).ToList
        Assert.Equal(2, found.Count)
        Assert.Equal({GetType(DI710), GetType(DI718Bx)}, found.Select(Function(c) c.ModelType))
        Assert.Equal({"127.0.0.2", "127.0.0.3"}, found.Select(Function(c) c.IPAddress))
        Assert.Equal({"00:80:A3:00:00:02", "00:80:A3:00:00:03"}, found.Select(Function(c) c.MACAddress))
        Assert.All(found, Sub(c) Assert.Equal(10001, c.Port))
    End Sub

    <Fact>
    Public Sub DiscoverModelKeepsOnlyThatModel()
        Dim found() As IConnection = Discovery.DiscoverModel(GetType(DI718Bx))
        Assert.Equal("127.0.0.3", DirectCast(Assert.Single(found), TCPConnection).IPAddress)
        ' No DI-718 is running, so the result is Nothing rather than an empty array.
        Assert.Null(Discovery.DiscoverModel(GetType(DI718)))
    End Sub

    <Fact>
    Public Sub DiscoverSerialFindsTheInstrumentWithThatSerialNumber()
        Dim found As TCPConnection = Discovery.DiscoverSerial("SN719D01")
        Assert.Equal("127.0.0.3", found.IPAddress)
        Assert.Equal(GetType(DI718Bx), found.ModelType)
        Assert.Null(Discovery.DiscoverSerial("SN000000"))
    End Sub

End Class

''' <summary>
''' Ethernet discovery of an instrument at 127.0.0.4 that answers the identification request and
''' never the request for its model.
''' </summary>
Public Class DiscoveryOfAnUnnamedInstrumentTests

    <Fact>
    Public Sub DiscoveryEndsWithoutIt()
        Pribero.My.MySettings.Default("DiscoveryBroadcastAddress") = "127.0.0.1"
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.4"), 10001)
        listener.Start()
        Dim instrument = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    Dim request(2) As Byte
                    client.GetStream.Read(request, 0, request.Length)
                    client.GetStream.Write(Text.Encoding.ASCII.GetBytes("A0PRIBERO"))
                    ' Holds the connection open without replying, so discovery must give up on the
                    ' model query by itself.
                    Threading.Thread.Sleep(15000)
                End Using
            End Sub)
        Using responder As StandIn = StandIn.Responder("127.0.0.4=00:80:A3:00:00:04")
            ' Running discovery on a task lets the test bound it at 30 seconds and fail instead of
            ' hanging.
            Dim found = Threading.Tasks.Task.Run(Function() Discovery.DiscoverAll())
            Assert.True(found.Wait(30000), "discovery did not end")
            Assert.Empty(found.Result)
        End Using
        listener.Stop()
    End Sub

End Class
