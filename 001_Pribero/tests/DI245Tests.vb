Imports System.Threading
Imports Pribero.Simple

''' <summary>
''' Drives a DI-245 through a StandIn on a pseudo-terminal, both directly and through
''' Pribero.Simple, and checks the scaled values against worked formulas.
''' </summary>
Public Class DI245Tests

    ''' <summary>
    ''' Points a new UsbConnection for DI245 at the StandIn's path and assigns it before Connect,
    ''' which must succeed. The StandIn must stay open while the returned device is used.
    ''' </summary>
    Private Shared Function Connected(ByVal standIn As StandIn) As DI245
        Dim device As New DI245()
        Dim connection As New UsbConnection(GetType(DI245))
        connection.Port = standIn.Path
        device.Connection = connection
        Assert.Equal(StartResultCode.Success, device.Connect())
        Return device
    End Function

    <Fact>
    Public Sub AcquiresAnalogThermocoupleAndDigitalInputs()
        ' The values 1000, -500 and 3 come back in scan order for channels 0, 1 and 4.
        Using standIn As StandIn = StandIn.OnPty("DI-245", "SN245001", 1000, -500, 3)
            Dim device As DI245 = Connected(standIn)
            Dim analog As DI245AnalogVoltageIn = device.Channels(0)
            Dim range As New Range(Of Double)
            range.Minimum = -10
            range.Maximum = 10
            analog.InputRange = range
            analog.Enabled = True
            ' Channel 1 is replaced by the type change, so it is fetched again only after
            ' ChangeChannelType returns True.
            Assert.True(device.ChangeChannelType(1, GetType(DI245ThermocoupleIn)))
            Dim thermocouple As DI245ThermocoupleIn = device.Channels(1)
            thermocouple.Type = TCType.K
            thermocouple.Enabled = True
            device.Channels(4).Enabled = True
            analog.SampleRate = 10

            StandIn.StartAndWait(device)
            ' Nine Shorts hold 3 scans × 3 channels.
            Dim counts(8) As Short
            Assert.Equal(3, device.GetInterleavedData(counts, 0, 3))
            Assert.Equal(New Short() {1000, -500, 3, 1000, -500, 3, 1000, -500, 3}, counts)
            Dim own(1) As Short
            analog.GetData(own, 0, 2)
            Assert.Equal(New Short() {1000, 1000}, own)
            ' The ±10 V range spans 20 V, so 1000 counts × 20 / 16384 = 1.220703125 V.
            Assert.Equal(1000 * 20 / 16384, analog.ConvertToVolts(Of Short, Double)(own)(0), 9)
            ' For type K, -500 × 1572 / 16384 + 586 = 538.0263671875, and the channel's _slope and
            ' _offset must give the same value.
            Assert.Equal(-500 * 1572 / 16384 + 586, thermocouple._slope * -500 + thermocouple._offset, 9)
            device.Stop()
            Assert.Equal(StartResultCode.Success, device.Disconnect())
            Assert.False(device.Connection.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsSerialNumberAndKeepsDescriptionInFlash()
        Using standIn As StandIn = StandIn.OnPty("DI-245", "SN245002")
            Dim device As DI245 = Connected(standIn)
            Assert.Equal("SN245002", device.SerialNumber)
            device.Description = "Bench 7"
            ' The description reads back space-filled to 16 characters: "Bench 7" plus 9 spaces.
            Assert.Equal("Bench 7         ", device.Description)
            device.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub ThermocoupleTypeOnlyFitsInputsZeroToThree()
        Dim device As New DI245()
        Assert.False(device.ChangeChannelType(4, GetType(DI245ThermocoupleIn)))
        Assert.IsType(Of DI245DigitalIn)(device.Channels(4))
        Assert.False(device.ChangeChannelType(0, GetType(String)))
    End Sub

    <Fact>
    Public Sub NewThermocoupleIsConfiguredAsTypeJ()
        ' A new thermocouple starts as type J with gain index 2 and an input range minimum of
        ' -210.
        Dim thermocouple As New DI245ThermocoupleIn(New DI245())
        Assert.Equal(TCType.J, thermocouple.Type)
        Assert.Equal(2, thermocouple._gainIndex)
        Assert.Equal(-210, thermocouple.InputRange.Minimum)
    End Sub

    <Theory>
    <InlineData(GetType(DI245))>
    <InlineData(GetType(DI808))>
    Public Sub DeriveSampleRateClearsSinc4AtLowRates(ByVal model As Type)
        Dim device As Object = Activator.CreateInstance(model)
        Dim sf, af As Integer
        Dim sinc4 As Integer = 0
        ' The call is late-bound through Object, with sf, af and sinc4 filled by reference. At
        ' 1000 Hz sinc4 is set to 1, and at 100 Hz sf becomes 79 and sinc4 is cleared.
        device.DeriveSampleRate(1000, 1, sf, af, sinc4)
        Assert.Equal(1, sinc4)
        device.DeriveSampleRate(100, 1, sf, af, sinc4)
        Assert.Equal(79, sf)
        Assert.Equal(0, sinc4)
    End Sub

    ''' <summary>
    ''' The example form's path through Pribero.Simple, in its order.
    ''' </summary>
    <Fact>
    Public Sub SimpleLayerRunsTheExampleFormsJob()
        Using standIn As StandIn = StandIn.OnPty("DI-245", "SN245003", -500, 1000, 2)
            Dim connection As New UsbConnection(GetType(DI245))
            connection.Port = standIn.Path
            Dim device As New PriberoDevice(connection)
            device.Connect()
            Assert.Equal("DI-245", device.Model)
            Assert.Equal("SN245003", device.SerialNumber)
            Assert.Equal(standIn.Path, device.ComPort)

            ' Every input 0 to 3 becomes a thermocouple and is disabled, so only the channels
            ' enabled below enter the scan.
            For index As Integer = 0 To 3
                device.ChangeChannelType(index, ChannelType.AnalogTC)
                device.ChannelArray(index).Enabled = False
            Next
            device.ChannelArray(0).TCType = TCTypeName.J
            device.ChannelArray(0).Enabled = True
            Dim trange As New Range(Of Double)
            ' The string "10" is converted to the Double 10, and Minimum is left at its default.
            trange.Maximum = "10"
            device.ChangeChannelType(1, ChannelType.Analog)
            device.ChannelArray(1).InputRange = trange
            device.ChannelArray(1).Enabled = True
            ' Channel number 8 maps to slot 4, the digital input.
            device.ChannelArray(8).Enabled = True
            device.SampleRatePerChannel = 10
            Assert.Equal(10, device.SampleRatePerChannel, 6)
            device.NewDataMinimum = 1

            Dim scaled() As Double = Nothing
            Dim arrived As New ManualResetEventSlim
            ' Only the first NewData is used: the handler reads every scan available without
            ' waiting, sizing the buffer as scans × width.
            AddHandler device.NewData,
                Sub()
                    If arrived.IsSet Then Return
                    Dim scans As Integer = device.NumberOfScansAvailable
                    Dim data(scans * device.NumberOfChannelsEnabled - 1) As Double
                    device.GetInterleavedScaledData(data, 0, scans)
                    scaled = data
                    arrived.Set()
                End Sub
            device.Start()
            Assert.True(arrived.Wait(10000), "no NewData")
            device.Stop()

            Assert.Equal(3, device.NumberOfChannelsEnabled)
            ' For type J, -500 × 1410 / 16384 + 495 = 451.97021484375 °C.
            Assert.Equal(-500 * 1410 / 16384 + 495, scaled(0), 9)
            ' The expected 20 V span shows the range with maximum 10 became a ±10 V range, so 1000
            ' counts gives 1.220703125 V.
            Assert.Equal(1000 * 20 / 16384, scaled(1), 9)
            ' The digital input's bits are copied unscaled, so 2 stays 2.
            Assert.Equal(2, scaled(2))
        End Using
    End Sub

End Class
