Public Class DI808Tests

    <Fact>
    Public Sub AcquiresAnalogThermocoupleAndDigitalInputs()
        Using standIn As StandIn = StandIn.OnPty("DI-808", "SN808001", 1000, -500, 3)
            ' The connection the device makes itself, given the port, decodes as an assigned one does.
            Dim device As New DI808()
            ' The cast assumes the device creates a UsbConnection by default; only its port has to
            ' be set before Connect.
            DirectCast(device.Connection, UsbConnection).Port = standIn.Path
            Assert.Equal(StartResultCode.Success, device.Connect())
            Dim analog As DI808AnalogVoltageIn = device.Channels(0)
            Dim range As New Range(Of Double)
            range.Minimum = -10
            range.Maximum = 10
            analog.InputRange = range
            analog.Enabled = True
            ' Input 1 accepts the thermocouple type, so the call returns True and replaces the
            ' channel in the Channels list; it is fetched again on the next line.
            Assert.True(device.ChangeChannelType(1, GetType(DI808ThermocoupleIn)))
            Dim thermocouple As DI808ThermocoupleIn = device.Channels(1)
            thermocouple.Type = TCType.K
            thermocouple.Enabled = True
            device.Channels(8).Enabled = True
            analog.SampleRate = 10
            ' Returns after the first NewData, so at least one scan is buffered; the reads below
            ' depend on this.
            StandIn.StartAndWait(device)

            Dim counts(5) As Short
            ' The call returns 2 scans, each holding analog, thermocouple and digital in scan
            ' order; with three counts for three entries every scan repeats 1000, -500, 3.
            Assert.Equal(2, device.GetInterleavedData(counts, 0, 2))
            Assert.Equal(New Short() {1000, -500, 3, 1000, -500, 3}, counts)
            Dim own(0) As Short
            analog.GetData(own, 0, 1)
            ' The count of 1000 scaled by the 20 V span of the -10..10 range over 16384 gives the
            ' expected volts, compared to 9 decimals.
            Assert.Equal(1000 * 20 / 16384, analog.ConvertToVolts(Of Short, Double)(own)(0), 9)
            thermocouple.GetData(own, 0, 1)
            ' The channel's own _slope and _offset, set for type K, must map the count -500 to the
            ' expected linear value.
            Assert.Equal(-500 * 1572 / 16384 + 586, own(0) * thermocouple._slope + thermocouple._offset, 9)
            device.Stop()
            Assert.Equal(StartResultCode.Success, device.Disconnect())
        End Using
    End Sub

    <Fact>
    Public Sub ReadsSerialNumberAndKeepsDescriptionInFlash()
        Using standIn As StandIn = StandIn.OnPty("DI-808", "SN808002")
            Dim device As DI808 = standIn.Attach(New DI808())
            Assert.Equal("SN808002", device.SerialNumber)
            device.Description = "Furnace 2"
            Assert.Equal("Furnace 2       ", device.Description)
        End Using
    End Sub

    <Fact>
    Public Sub CountsTheEnabledAnalogInputs()
        Dim device As New DI808()
        For Each number As Integer In {0, 2, 5}
            device.Channels(number).Enabled = True
        Next
        ' Counts only enabled channels, so 0, 2 and 5 give 3 even with no connection.
        Assert.Equal(3, device.GetMaxChannelsEnabled())
    End Sub

    ''' <summary>
    ''' Low rates take the filtered settings, down to the slowest (about 3.58 Hz), never the
    ''' fastest; several channels aim at ten times the rate.
    ''' </summary>
    <Theory>
    <InlineData(1.0, 1, 3.584)>
    <InlineData(1.0, 2, 10.0)>
    Public Sub DeriveSampleRateKeepsLowRates(ByVal rate As Double, ByVal channels As Integer, ByVal expected As Double)
        Dim device As New DI808()
        Dim sf, af, sinc4 As Integer
        ' The three settings come back through ByRef arguments; the rate is compared to 3
        ' decimals.
        Assert.Equal(expected, device.DeriveSampleRate(rate, channels, sf, af, sinc4), 3)
        ' A nonzero af shows that a filtered setting was chosen in both cases.
        Assert.NotEqual(0, af)
    End Sub

    <Fact>
    Public Sub ThermocoupleOnlyOnInputsZeroToThreeAndNewOnesAreTypeJ()
        Dim device As New DI808()
        ' Input 5 is outside 0 to 3, so the call returns False and the slot keeps its analog
        ' voltage channel.
        Assert.False(device.ChangeChannelType(5, GetType(DI808ThermocoupleIn)))
        Assert.IsType(Of DI808AnalogVoltageIn)(device.Channels(5))
        Dim thermocouple As New DI808ThermocoupleIn(device)
        Assert.Equal(TCType.J, thermocouple.Type)
        Assert.Equal(2, thermocouple._gainIndex)
    End Sub

End Class
