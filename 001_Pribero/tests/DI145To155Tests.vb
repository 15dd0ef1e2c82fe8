''' <summary>
''' Runs the DI-145, DI-149 and DI-155 against a StandIn on a pseudo-terminal, each in the order
''' connect or Attach, configure channels, start, read, Stop. Each acquisition test enables a set of
''' channels and reads two interleaved scans of raw counts. It checks those counts against the
''' values the StandIn was given, in scan order, then scales one analog channel's own copy to volts.
''' Other tests check that output and counter commands appear in the StandIn's echo, and that
''' SerialNumber and Start return after their waits when the unit answers as a DI-245 does. The last
''' test checks that channel types stay fixed.
''' </summary>
Public Class DI145To155Tests

    <Fact>
    Public Sub DI145AcquiresAnalogAndDigitalInputs()
        Using standIn As StandIn = StandIn.OnPty("DI-145", "SN145001", 1000, -300, 21)
            ' The connection the device makes itself, given the port, decodes as an assigned one does.
            Dim device As New DI145()
            ' The DI145 builds its own connection, so only its port needs setting before Connect.
            DirectCast(device.Connection, UsbConnection).Port = standIn.Path
            Assert.Equal(StartResultCode.Success, device.Connect())
            Assert.Equal("SN145001", device.SerialNumber)
            device.Channels(0).Enabled = True
            device.Channels(1).Enabled = True
            device.Channels(4).Enabled = True
            StandIn.StartAndWait(device)

            ' Six Shorts hold 2 scans × 3 enabled channels (0, 1 and 4).
            Dim counts(5) As Short
            Assert.Equal(2, device.GetInterleavedData(counts, 0, 2))
            Assert.Equal(New Short() {1000, -300, 21, 1000, -300, 21}, counts)
            Dim analog As DI145AnalogVoltageIn = device.Channels(1)
            Dim own(0) As Short
            analog.GetData(own, 0, 1)
            ' -300 counts × 20 / 4096 = -1.46484375 V.
            Assert.Equal(-300 * 20 / 4096, analog.ConvertToVolts(Of Short, Double)(own)(0), 9)
            device.Stop()
            device.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub DI149AcquiresAnalogDigitalFrequencyAndCounterInputs()
        Using standIn As StandIn = StandIn.OnPty("DI-149", "SN149001", -1000, 9, 4000, 12345)
            Dim device As DI149 = standIn.Attach(New DI149())
            Assert.Equal("SN149001", device.SerialNumber)
            Dim frequency As DI149FrequencyIn = device.Channels(9)
            Dim range As New Range(Of Double)
            range.Maximum = 500
            frequency.InputRange = range
            ' A maximum of 500 is expected to select gain index 5.
            Assert.Equal(5, frequency._gainIndex)
            For Each number As Integer In {0, 8, 9, 10}
                device.Channels(number).Enabled = True
            Next
            device.Channels(0).SampleRate = 50
            StandIn.StartAndWait(device)

            ' Eight Shorts hold 2 scans × 4 enabled channels (0, 8, 9 and 10).
            Dim counts(7) As Short
            Assert.Equal(2, device.GetInterleavedData(counts, 0, 2))
            Assert.Equal(New Short() {-1000, 9, 4000, 12345, -1000, 9, 4000, 12345}, counts)
            Dim analog As DI149AnalogVoltageIn = device.Channels(0)
            Dim own(0) As Short
            analog.GetData(own, 0, 1)
            ' -1000 counts × 20 / 4096 = -4.8828125 V.
            Assert.Equal(-1000 * 20 / 4096, analog.ConvertToVolts(Of Short, Double)(own)(0), 9)
            device.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub DI155AcquiresAnalogDigitalFrequencyAndCounterInputs()
        Using standIn As StandIn = StandIn.OnPty("DI-155", "SN155001", 5000, 17, 300, 16000)
            Dim device As DI155 = standIn.Attach(New DI155())
            Assert.Equal("SN155001", device.SerialNumber)
            For slot As Integer = 0 To 6
                ' This enables slots 0, 4, 5 and 6 and disables 1 to 3, which gives a width of 4
                ' and eight Shorts for two scans.
                device.Channels(slot).Enabled = (slot = 0 OrElse slot >= 4)
            Next
            ' Setting a rate on slot 7 must still leave every slot from 4 to 7 with a positive
            ' rate.
            device.Channels(7).SampleRate = 100
            For slot As Integer = 4 To 7
                Assert.True(device.Channels(slot).SampleRate > 0)
            Next
            StandIn.StartAndWait(device)

            Dim counts(7) As Short
            Assert.Equal(2, device.GetInterleavedData(counts, 0, 2))
            Assert.Equal(New Short() {5000, 17, 300, 16000, 5000, 17, 300, 16000}, counts)
            Dim analog As DI155AnalogVoltageIn = device.Channels(0)
            Dim own(0) As Short
            analog.GetData(own, 0, 1)
            ' The slope is the input range's span over 16384 counts, so the expected value is 5000
            ' × slope.
            Dim slope As Double = (analog.InputRange.Maximum - analog.InputRange.Minimum) / 16384
            Assert.Equal(5000 * slope, analog.ConvertToVolts(Of Short, Double)(own)(0), 9)
            device.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' The output and counter commands reach the wire: the stand-in echoes each command it gets.
    ''' </summary>
    <Theory>
    <InlineData("DI-149")>
    <InlineData("DI-155")>
    Public Sub DigitalOutputAndCounterResetSendTheirCommands(ByVal model As String)
        Using standIn As StandIn = StandIn.OnPty(model, "SN000001")
            ' The CType gives both branches of If the common type IDevice.
            Dim device As IDevice = standIn.Attach(If(model = "DI-149", New DI149(), CType(New DI155(), IDevice)))
            Dim output As IOut = device.Channels.Last
            Assert.Equal(IODirection.Output, DirectCast(output, IDigital).Direction)
            Assert.Equal(0, output.SetData(New Integer() {3, 10}, 1, 1))
            ' The expected wire command is D0A followed by a carriage return.
            Assert.Equal("D0A" & vbCr, Echo(device))
            DirectCast(device.Channels.OfType(Of ICounter).First, ICounter).Reset()
            Assert.Equal("R1" & vbCr, Echo(device))
        End Using
    End Sub

    ''' <summary>
    ''' Polls every 20 ms, for up to 5 s, until at least 3 bytes are waiting. It then sleeps 100 ms
    ''' more so the rest of the echo, such as the carriage return, arrives before everything
    ''' available is read. With nothing waiting, the buffer is empty and the result is "".
    ''' </summary>
    Private Shared Function Echo(ByVal device As IDevice) As String
        Dim connection As IConnectionIO = device.Connection
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While connection.Available < 3 AndAlso watch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Threading.Thread.Sleep(100)
        Dim bytes(connection.Available - 1) As Byte
        connection.Read(bytes, 0, bytes.Length)
        Return Text.Encoding.ASCII.GetString(bytes)
    End Function

    ''' <summary>
    ''' A unit that echoes nothing and answers the serial-number query with 11 bytes (as the DI-245
    ''' stand-in does): the serial number comes back empty and Start fails, each after its wait.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DI145))>
    <InlineData(GetType(DI149))>
    <InlineData(GetType(DI155))>
    Public Sub SerialNumberAndStartEndWhenTheUnitDoesNotAnswer(ByVal model As Type)
        ' The StandIn answers as a DI-245, so the DI-145, DI-149 and DI-155 each receive replies
        ' they cannot use.
        Using standIn As StandIn = StandIn.OnPty("DI-245", "SN000001")
            Dim device As IDevice = standIn.Attach(Of IDevice)(Activator.CreateInstance(model))
            ' Running on a task bounds a hang at 30 s instead of blocking the test run.
            Dim serial = Threading.Tasks.Task.Run(Function() device.SerialNumber)
            Assert.True(serial.Wait(30000), "SerialNumber did not end")
            Assert.Equal("", serial.Result)
            device.Channels(0).Enabled = True
            Dim start = Threading.Tasks.Task.Run(Function() device.Start())
            Assert.True(start.Wait(30000), "Start did not end")
            Assert.Equal(StartResultCode.GeneralFailure, start.Result)
        End Using
    End Sub

    <Fact>
    Public Sub ChannelTypesAreFixedAndDescriptionIsKept()
        ' None of the three models accepts a thermocouple type in slot 0.
        For Each device As IDevice In New IDevice() {New DI145(), New DI149(), New DI155()}
            Assert.False(device.ChangeChannelType(0, GetType(DI245ThermocoupleIn)))
            Dim described As Object = device
            ' Description is reached late-bound through Object. It reads back unpadded, unlike the
            ' DI-245's, which comes back space-filled to 16 characters.
            described.Description = "Line 4"
            Assert.Equal("Line 4", CStr(described.Description))
        Next
    End Sub

End Class
