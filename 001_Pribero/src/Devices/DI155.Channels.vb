' Typed references to the DI-155's eight channel objects; the constructor also stores them in
' _Channels, and ProcessBinaryData updates their wrap counts.
Namespace Devices
Partial Public Class DI155
#Region "Channel declarations"
    Private ch0 As Channels.DI155AnalogVoltageIn
    Private ch1 As Channels.DI155AnalogVoltageIn
    Private ch2 As Channels.DI155AnalogVoltageIn
    Private ch3 As Channels.DI155AnalogVoltageIn
    Private ch8 As Channels.DI155DigitalIn
    Private ch9 As Channels.DI155FrequencyIn
    Private ch10 As Channels.DI155CounterIn
    Private ch11 As Channels.DI155DigitalOut
#End Region
End Class
End Namespace
