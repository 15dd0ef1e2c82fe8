' Declares the capabilities a device's channels can have, each as an interface layered on
' IChannel, along with the enums those interfaces use. A channel implements only the interfaces
' that fit it. IIn adds reading samples into a caller's buffer, and IAnalogVoltage combines that
' input with a voltage range and oversampling settings. IOut stands apart from IChannel. A voltage
' input exposes IChannel's members once, even though it reaches IChannel through both IVoltage and
' IIn.
Imports Pribero.Devices

Namespace Channels
    Public Interface IChannel
        Property Enabled() As Boolean
        ReadOnly Property [Number]() As Integer
        Property SampleRate() As Double
        ReadOnly Property DataRange() As Range(Of Double)

    End Interface

    Public Interface ICounter
        Inherits IChannel
        Sub Reset()
    End Interface

    Public Interface IDigital
        Inherits IChannel
        Property Direction() As IODirection

    End Interface

    Public Interface IFrequency
        Inherits IChannel
        Property Rate() As Double

    End Interface

    Public Interface IIn
        Inherits IChannel
        ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double))
        ReadOnly Property Available() As Integer
        Function GetData(Of T)(buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer

    End Interface

    ''' <summary>
    ''' A channel whose input range is given in volts.
    ''' </summary>
    Public Interface IVoltage
        Inherits IChannel
        Property InputRange() As Range(Of Double)

    End Interface

    ''' <summary>
    ''' An analog voltage input. ConvertToVolts turns raw counts into volts through the slope and
    ''' offset the channel computes at Start.
    ''' </summary>
    Public Interface IAnalogVoltage
        Inherits IVoltage, IIn
        ReadOnly Property OversamplingFactor() As Double
        ReadOnly Property OversamplingMethod() As OversamplingMethod
        Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y()

    End Interface

    Public Interface IAnalogCurrent
        Inherits IChannel

    End Interface

    ''' <summary>
    ''' IOut does not inherit IChannel, so an output type must also implement IChannel to be held in
    ''' a device's Channels list.
    ''' </summary>
    Public Interface IOut
        Function SetData(Of T)(buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer

    End Interface

    Public Interface IThermocouple
        Inherits IChannel
        Property [Type]() As TCType

    End Interface

    Public Enum InputConfiguration
        SingleEnded
        Differential
    End Enum

    Public Enum IODirection
        Input
        Output
        Both
    End Enum

    Public Enum TCType
        J
        K
        T
        B
        R
        E
        N
        S
    End Enum

    Public Enum OversamplingMethod
        Average
        Maximum
        Minimum
        RMS
        Frequency
        ''' <summary>
        ''' LastPoint is fixed at 7 while the members before it take 0 through 4, so the values 5
        ''' and 6 name no member.
        ''' </summary>
        LastPoint = 7

    End Enum
End Namespace
