Imports Pribero.Channels
Imports Pribero.Devices

Namespace Simple
    ''' <summary>
    ''' One input of a PriberoDevice, by the channel number the simple layer uses. Each access
    ''' reaches the device's current channel in that slot, so it follows ChangeChannelType.
    ''' </summary>
    Public Class PriberoChannel

        Private _Device As IDevice
        Private _Slot As Integer

        Friend Sub New(ByVal device As IDevice, ByVal slot As Integer)
            _Device = device
            _Slot = slot
        End Sub

        Private ReadOnly Property Channel() As IChannel
            Get
                Return _Device.Channels(_Slot)
            End Get
        End Property

        Public Property Enabled() As Boolean
            Get
                Return Channel.Enabled
            End Get
            Set(ByVal value As Boolean)
                Channel.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' The thermocouple type of a thermocouple channel.
        ''' </summary>
        Public Property TCType() As TCTypeName
            Get
                Return [Enum].Parse(GetType(TCTypeName), DirectCast(Channel, IThermocouple).Type.ToString)
            End Get
            Set(ByVal value As TCTypeName)
                DirectCast(Channel, IThermocouple).Type = [Enum].Parse(GetType(Channels.TCType), value.ToString)
            End Set
        End Property

        ''' <summary>
        ''' The input range in volts of an analog channel; the channel snaps it to a range it has.
        ''' </summary>
        Public Property InputRange() As Range(Of Double)
            Get
                Return DirectCast(Channel, IVoltage).InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                DirectCast(Channel, IVoltage).InputRange = value
            End Set
        End Property

    End Class
End Namespace
