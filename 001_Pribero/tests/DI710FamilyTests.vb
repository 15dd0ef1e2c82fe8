''' <summary>
''' The DI-710, DI-161, DI-718 and DI-718Bx: NUL commands, calibration words read from the device
''' (the stand-in's cal=7000 is a factor of 0.875) and 14-bit samples.
''' </summary>
Public Class DI710FamilyTests

    Private Shared Function Range(ByVal maximum As Double) As Range(Of Double)
        Dim result As New Range(Of Double)
        result.Minimum = -maximum
        result.Maximum = maximum
        Return result
    End Function

    ''' <summary>
    ''' Enables analog inputs 0 and 1 (the second differential, with range) and the digital input,
    ''' starts, and checks the calibrated counts, the digital bits and the volts of input 0.
    ''' </summary>
    Private Shared Sub AcquireAndCheck(ByVal device As IDevice, ByVal volts As Double)
        Dim first As IAnalogVoltage = device.Channels(0)
        first.Enabled = True
        Dim second As Object = device.Channels(1)
        second.InputConfiguration = InputConfiguration.Differential
        second.Enabled = True
        device.Channels.Last.Enabled = True
        StandIn.StartAndWait(device)

        Dim counts(5) As Short
        Assert.NotEqual(-1, device.GetInterleavedData(counts, 0, 2))
        Assert.Equal(New Short() {875, -350, 77, 875, -350, 77}, counts)
        Dim own(0) As Short
        first.GetData(own, 0, 1)
        Assert.Equal(875, own(0))
        Assert.Equal(875 * volts / 16384, first.ConvertToVolts(Of Short, Double)(own)(0), 9)
        device.Stop()
    End Sub

    <Fact>
    Public Sub DI710AcquiresOverTcp()
        Using standIn As StandIn = StandIn.OnTcp("DI-710", 17101, "SN710001", "cal=7000", 1000, -400, 77)
            Dim device As DI710 = standIn.Attach(New DI710(), 17101)
            Assert.Equal("SN710001", device.SerialNumber)
            DirectCast(device.Channels(0), DI710AnalogVoltageIn).InputRange = Range(1)
            AcquireAndCheck(device, 2)
            Assert.Equal(StartResultCode.Success, device.DisConnect())
            ' Once the connection's reading thread has ended, the same connection opens again.
            Threading.Thread.Sleep(500)
            Assert.Equal(StartResultCode.Success, device.Connect())
        End Using
    End Sub

    <Fact>
    Public Sub DI710AcquiresOverUsb()
        Using standIn As StandIn = StandIn.OnPty("DI-710", "SN710002", "cal=7000", 1000, -400, 77)
            Dim device As DI710 = standIn.Attach(New DI710())
            Assert.Equal("SN710002", device.SerialNumber)
            Assert.Equal(38400, DirectCast(device.Connection, UsbConnection)._SerialPort.BaudRate)
            AcquireAndCheck(device, 20)
        End Using
    End Sub

    <Fact>
    Public Sub DI161AcquiresOverTcpThroughTheDI710Channels()
        Using standIn As StandIn = StandIn.OnTcp("DI-161", 17102, "SN161001", "cal=7000", 1000, -400, 77)
            Dim device As DI161 = standIn.Attach(New DI161(), 17102, connect:=False)
            Assert.Equal(StartResultCode.Success, device.Connect())
            Assert.Equal("SN161001", device.SerialNumber)
            Assert.Equal(17, device.Channels.Count)
            AcquireAndCheck(device, 20)
        End Using
    End Sub

    <Fact>
    Public Sub DI718AcquiresOverTcpOnItsFiveVoltRange()
        Using standIn As StandIn = StandIn.OnTcp("DI-718", 17103, "SN718001", "cal=7000", 1000, -400, 77)
            Dim device As DI718 = standIn.Attach(New DI718(), 17103)
            Assert.Equal("SN718001", device.SerialNumber)
            Dim analog As DI718AnalogVoltageIn = device.Channels(0)
            Assert.Single(analog.PossibleInputRanges)
            analog.InputRange = Range(5)
            AcquireAndCheck(device, 10)
        End Using
    End Sub

    <Fact>
    Public Sub DI718BxAcquiresOverTcpOnItsRanges()
        Using standIn As StandIn = StandIn.OnTcp("DI-718Bx", 17104, "SN719001", "cal=7000", 1000, -400, 77)
            Dim device As DI718Bx = standIn.Attach(New DI718Bx(), 17104)
            Assert.Equal("SN719001", device.SerialNumber)
            Dim analog As DI718BxAnalogVoltageIn = device.Channels(0)
            Assert.Equal(New Double() {5, 2.5, 1.25, 0.625}, analog.PossibleInputRanges.Select(Function(r) r.Maximum))
            analog.InputRange = Range(1.25)
            AcquireAndCheck(device, 2.5)
            Assert.Equal(StartResultCode.Success, device.DisConnect())
        End Using
    End Sub

    ''' <summary>
    ''' Two inputs at the default 100 Hz: the first Start already derives dividers that give 100 Hz
    ''' for two channels, and a restart keeps them.
    ''' </summary>
    <Theory>
    <InlineData("DI-710", 17111)>
    <InlineData("DI-161", 17112)>
    <InlineData("DI-718", 17113)>
    <InlineData("DI-718Bx", 17114)>
    Public Sub FirstStartCountsChannelsAndRestartKeepsTheRate(ByVal model As String, ByVal port As Integer)
        Using standIn As StandIn = StandIn.OnTcp(model, port, "SN000001")
            Dim device As IDevice = Activator.CreateInstance(GetType(IDevice).Assembly.GetType("Pribero.Devices." & model.Replace("-", "")))
            standIn.Attach(device, port)
            device.Channels(0).Enabled = True
            device.Channels(1).Enabled = True
            Dim dividers As New List(Of List(Of Double))
            For run As Integer = 1 To 2
                StandIn.StartAndWait(device)
                device.Stop()
                dividers.Add(device.BurstRateDivider)
                ' A decode that raced Stop for the last bytes gives up at the read timeout.
                Threading.Thread.Sleep(1500)
            Next
            Assert.Equal(100, 14400 / ((dividers(0)(0) + 1) * (2 + dividers(0)(1))), 6)
            Assert.Equal(dividers(0), dividers(1))
        End Using
    End Sub

    <Fact>
    Public Sub DI718BxChannelRateSearchFollowsTheDevice()
        Dim device As New DI718Bx()
        device.Channels(0).Enabled = True
        device.Channels(0).SampleRate = 1000
        Dim fromChannel As List(Of Double) = device.BurstRateDivider
        Assert.Equal(14400 / ((1 + fromChannel(1)) * (fromChannel(0) + 1)), device.Channels(0).SampleRate, 6)
        Assert.True(fromChannel(0) < 13, "the search from 0 finds an exact pair below 13")
    End Sub

    ''' <summary>
    ''' With two inputs, 57.3 Hz is nearest with a counter divider of -1; the search keeps to 0 and
    ''' above.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DI710))>
    <InlineData(GetType(DI718))>
    Public Sub ChannelRateSearchKeepsTheCounterDividerAtZeroOrAbove(ByVal model As Type)
        Dim device As IDevice = Activator.CreateInstance(model)
        device.Channels(0).Enabled = True
        device.Channels(1).Enabled = True
        device.Channels(0).SampleRate = 57.3
        Assert.InRange(device.BurstRateDivider(1), 0, 32767)
    End Sub

    ''' <summary>
    ''' A unit that takes the connection and never answers: Connect fails once the wait for the
    ''' serial number is over.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DI710), 17131)>
    <InlineData(GetType(DI161), 17132)>
    <InlineData(GetType(DI718), 17133)>
    <InlineData(GetType(DI718Bx), 17134)>
    Public Sub ConnectFailsWhenTheUnitDoesNotAnswer(ByVal model As Type, ByVal port As Integer)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Dim device As Object = Activator.CreateInstance(model)
        Dim connection As New TCPConnection(model)
        connection.IPAddress = "127.0.0.1"
        connection.Port = port
        connection.ReadTimeout = 500
        device.Connection = connection
        Dim connect = Threading.Tasks.Task.Run(Function() CType(device.Connect(), StartResultCode))
        Assert.True(connect.Wait(30000), "Connect did not end")
        Assert.Equal(StartResultCode.GeneralFailure, connect.Result)
        connection.Disconnect()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' A host whose one place in its queue of connections is taken leaves the next connection
    ''' waiting: each attempt is given up at the read timeout.
    ''' </summary>
    <Fact>
    Public Sub TcpConnectGivesUpEachAttemptAtItsWait()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 17135)
        listener.Start(0)
        Using queued As New Net.Sockets.TcpClient("127.0.0.1", 17135)
            Dim connection As New TCPConnection(GetType(DI710))
            connection.IPAddress = "127.0.0.1"
            connection.Port = 17135
            connection.ReadTimeout = 200
            Dim connect = Threading.Tasks.Task.Run(Sub() connection.Connect())
            Assert.True(connect.Wait(10000), "Connect did not end")
            Assert.False(connection.IsConnected)
            connection.Disconnect()
        End Using
        listener.Stop()
    End Sub

    <Fact>
    Public Sub NewDI718BxInputIsOnItsFiveVoltRange()
        Dim analog As New DI718BxAnalogVoltageIn(New DI718Bx())
        Assert.Equal(5, analog.InputRange.Maximum)
        Assert.Equal(1000 * 10 / 16384, analog.ConvertToVolts(Of Short, Double)(New Short() {1000})(0), 9)
    End Sub

    <Fact>
    Public Sub ChannelTypesAreFixed()
        For Each device As IDevice In New IDevice() {New DI710(), New DI161(), New DI718(), New DI718Bx()}
            Assert.False(device.ChangeChannelType(0, GetType(DI710Digital)))
        Next
    End Sub

End Class
