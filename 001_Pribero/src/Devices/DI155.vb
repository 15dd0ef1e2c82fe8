' Builds the DI-155 device. The constructor creates its USB connection, the scan list and eight
' channel objects, and stores channels 0–3 at indices 0–3 and channels 8–11 at indices 4–7 of
' _Channels, which matches the minus-4 mapping used when decoding. It then sets defaults such as a
' 100 sample rate and a 750000 base clock. The properties return copies of the channel and divider
' lists and a serial number fetched on first use.
Namespace Devices
Partial Public Class DI155
    Implements IDevice
    Friend Const ModelName As String = "DI-155"
    Private _Channels(7) As Channels.IChannel
    Private _SampleRate As Double
    Private _Description As String
    Private _Running As Boolean

    Public Sub New()
        ' Assigning through the Connection property rather than the field also subscribes
        ' OnNewData to the new connection.
        Connection = New Pribero.Connections.UsbConnection(GetType(DI155))
        _scanList = New List(Of Channels.IChannel)
        Array.Clear(_Channels, 0, _Channels.Count)
        '************************************************************
        'Assemble channel aggregation and set inherent channel properties
        '************************************************************
        ch0 = New Pribero.Channels.DI155AnalogVoltageIn(Me)
        ch0._Number = 0
        _Channels(0) = ch0
        ch1 = New Pribero.Channels.DI155AnalogVoltageIn(Me)
        ch1._Number = 1
        _Channels(1) = ch1
        ch2 = New Pribero.Channels.DI155AnalogVoltageIn(Me)
        ch2._Number = 2
        _Channels(2) = ch2
        ch3 = New Pribero.Channels.DI155AnalogVoltageIn(Me)
        ch3._Number = 3
        _Channels(3) = ch3
        ch8 = New Pribero.Channels.DI155DigitalIn(Me)
        ch8._Number = 8
        _Channels(4) = ch8
        ch9 = New Pribero.Channels.DI155FrequencyIn(Me)
        ch9._Number = 9
        _Channels(5) = ch9
        ch10 = New Pribero.Channels.DI155CounterIn(Me)
        ch10._Number = 10
        _Channels(6) = ch10
        ch11 = New Pribero.Channels.DI155DigitalOut(Me)
        ch11._number = 11
        _Channels(7) = ch11
        '************************************************************
        'Initialize Device Properies.
        '************************************************************
        _SampleRate = 100.0
        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 750000.0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(7500)
        _serialNumber = ""
    End Sub

    Public ReadOnly Property Channels As List(Of Pribero.Channels.IChannel) Implements IDevice.Channels
        Get
            ' Returns a new list on each call, so adding or removing items does not change
            ' _Channels, though the channel objects themselves are shared.
            Return New List(Of Channels.IChannel)(_Channels)
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _BaseClockFrequency
        End Get
    End Property

    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get
            ' In Visual Basic, Nothing compares equal to "", so a failed or empty read is retried
            ' on the next get instead of being cached.
            If _serialNumber = "" Then
                _serialNumber = GetSerialNumber()
            End If
            Return _serialNumber
        End Get
    End Property
End Class
End Namespace
