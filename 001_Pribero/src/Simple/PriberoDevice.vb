Imports Pribero.Channels
Imports Pribero.Connections
Imports Pribero.Devices

Namespace Simple
    ''' <summary>
    ''' One instrument for the simple layer: the device class for its connection's model, with that
    ''' connection assigned. Channel numbers are 0 to 3 for the inputs and 8 for the digital input.
    ''' </summary>
    Public Class PriberoDevice

        Private WithEvents _Device As IDevice

        ''' <summary>
        ''' NewData is raised off the UI thread, whenever the device raises its own NewData.
        ''' </summary>
        Public Event NewData()

        ''' <summary>
        ''' Makes the device class for connection.ModelType and assigns it the connection, the way
        ''' discovery does.
        ''' </summary>
        Public Sub New(ByVal connection As IConnection)
            _Device = Activator.CreateInstance(connection.ModelType)
            _Device.Connection = connection
        End Sub

        Public Sub Connect()
            Dim device As Object = _Device
            device.Connect()
        End Sub

        Public ReadOnly Property Model() As String
            Get
                Return _Device.Connection.Model
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String
            Get
                Return _Device.SerialNumber
            End Get
        End Property

        ''' <summary>
        ''' The serial port of a USB connection; empty for any other connection.
        ''' </summary>
        Public ReadOnly Property ComPort() As String
            Get
                If TypeOf _Device.Connection Is UsbConnection Then
                    Return DirectCast(_Device.Connection, UsbConnection).Port
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The channel with the given number: 0 to 3 the inputs, 8 the digital input (slot 4).
        ''' </summary>
        Public ReadOnly Property ChannelArray(ByVal index As Integer) As PriberoChannel
            Get
                If index = 8 Then index = 4
                Return New PriberoChannel(_Device, index)
            End Get
        End Property

        Public Function ChangeChannelType(ByVal index As Integer, ByVal type As ChannelType) As Boolean
            If type = ChannelType.AnalogTC Then
                Return _Device.ChangeChannelType(index, GetType(DI245ThermocoupleIn))
            End If
            Return _Device.ChangeChannelType(index, GetType(DI245AnalogVoltageIn))
        End Function

        ''' <summary>
        ''' Set before Start; reads back the per-channel rate the device will use for the channels
        ''' now enabled.
        ''' </summary>
        Public Property SampleRatePerChannel() As Double
            Get
                Return _Device.Channels(0).SampleRate
            End Get
            Set(ByVal value As Double)
                _Device.Channels(0).SampleRate = value
            End Set
        End Property

        Public Property NewDataMinimum() As Integer
            Get
                Return _Device.NewDataMinimum
            End Get
            Set(ByVal value As Integer)
                _Device.NewDataMinimum = value
            End Set
        End Property

        Public Sub Start()
            _Device.Start()
        End Sub

        Public Sub [Stop]()
            _Device.Stop()
        End Sub

        ''' <summary>
        ''' The interleave width of the data: the channels in the device's scan list.
        ''' </summary>
        Public ReadOnly Property NumberOfChannelsEnabled() As Integer
            Get
                Return DirectCast(_Device, DI245)._channelsEnabled
            End Get
        End Property

        ''' <summary>
        ''' The scans every enabled channel holds unread, so GetInterleavedScaledData can take them
        ''' without waiting.
        ''' </summary>
        Public ReadOnly Property NumberOfScansAvailable() As Integer
            Get
                Dim scans As Integer = Integer.MaxValue
                For Each channel As IChannel In _Device.Channels
                    If channel.Enabled Then scans = Math.Min(scans, DirectCast(channel, IIn).Available)
                Next
                If scans = Integer.MaxValue Then Return 0
                Return scans
            End Get
        End Property

        ''' <summary>
        ''' Reads scans scans into buffer from offset, scan by scan in scan-list order: volts for
        ''' analog channels, °C for thermocouple channels and the bits of the digital input.
        ''' Returns the scans read, or -1 when the device's read fails.
        ''' </summary>
        Public Function GetInterleavedScaledData(ByVal buffer() As Double, ByVal offset As Integer, ByVal scans As Integer) As Integer
            Dim width As Integer = NumberOfChannelsEnabled
            Dim raw(scans * width - 1) As Short
            Dim result As Integer = _Device.GetInterleavedData(raw, 0, scans)
            If result < 0 Then Return result
            Dim scanList As List(Of IChannel) = DirectCast(_Device, DI245)._scanList
            For slot As Integer = 0 To width - 1
                Dim column(scans - 1) As Short
                For scan As Integer = 0 To scans - 1
                    column(scan) = raw(scan * width + slot)
                Next
                Dim values() As Double = ScaleColumn(scanList(slot), column)
                For scan As Integer = 0 To scans - 1
                    buffer(offset + scan * width + slot) = values(scan)
                Next
            Next
            Return result
        End Function

        Private Shared Function ScaleColumn(ByVal channel As IChannel, ByVal column() As Short) As Double()
            Dim values(column.Length - 1) As Double
            If TypeOf channel Is IAnalogVoltage Then
                Return DirectCast(channel, IAnalogVoltage).ConvertToVolts(Of Short, Double)(column)
            ElseIf TypeOf channel Is DI245ThermocoupleIn Then
                Dim thermocouple As DI245ThermocoupleIn = DirectCast(channel, DI245ThermocoupleIn)
                ScaleHelpers.UsingSlopeOffset(column, values, thermocouple._slope, thermocouple._offset)
            Else
                Array.Copy(column, values, column.Length)
            End If
            Return values
        End Function

        Private Sub _Device_NewData(ByVal sender As Object, ByVal e As EventArgs) Handles _Device.NewData
            RaiseEvent NewData()
        End Sub

    End Class
End Namespace
