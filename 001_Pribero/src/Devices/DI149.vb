' Declares the DI149 device state and builds its fixed channel set. The constructor creates a
' UsbConnection, places eight analog inputs, one digital input, one frequency input, one counter
' input and one digital output in slots 0–11 whose index equals the channel number, and sets the
' default rate, clock and divider. The ring indices, wrap counts, scan list and enabled count
' declared here are written by the acquisition routines in the other part of the class.
' CalculateCalConstants turns each listed channel's input range into a per-count slope matching
' the bit width of the decoded readings.
Imports Pribero.Connections
Imports Pribero.Channels
Namespace Devices
        Public Class DI149
                Implements IDevice

#Region "Constants and Declarations"

                '--- Constants ---
                Friend Const ModelName As String = "DI-149"

                '--- Class-level Declarations ---
                Private _Channels(0 To 11) As IChannel
                ''' <summary>
                ''' Device-level requested rate that DeriveSampleRate turns into a counter. Defaults
                ''' to 100.
                ''' </summary>
                Private _SampleRate As Double
                Private _Description As String
                Private _Running As Boolean
                Public WithEvents _Connection As UsbConnection 'Physical or Virtual USB connection
                Friend _commandBuffer As Byte()
                Private _acquiring As Boolean = False
                '--- Buffer and Data Control Members
                Private _DataBuffer() As Int16 ' size of buffer to be determined based on number of channels enabled
                ''' <summary>
                ''' Number of readings per scan. It is set by DeriveChannelCounter and then replaced
                ''' by the scan-list count in Start.
                ''' </summary>
                Friend _channelsEnabled As Integer = 0
                Private _channelCounter As Integer = 0
                ''' <summary>
                ''' Next write position in the interleaved _DataBuffer.
                ''' </summary>
                Private _headIndex As Integer = 0
                ''' <summary>
                ''' Oldest unread interleaved position. It is pushed forward when the head catches
                ''' it.
                ''' </summary>
                Friend _interleavedTailIndex As Integer = 0
                ''' <summary>
                ''' Number of times the interleaved head has wrapped. It is copied into each input
                ''' channel on every wrap.
                ''' </summary>
                Friend _currentWrapCount As Integer = 0
                Friend _previousWrapCount As Integer = 0
                Private _availableScans As Integer = 0
                Private _newDataMinimum As Integer = 0
                ''' <summary>
                ''' Defines the order of readings within each binary scan.
                ''' </summary>
                Private _scanList As New List(Of IChannel)

                '--- Cal inf for binary data (volts) ---
                Private _gainList() As Double
                Private _offsetList() As Double

                ''' <summary>
                ''' Text-mode queue of parsed scan lines. _asciData holds the unterminated tail of
                ''' the last read.
                ''' </summary>
                Private _dataQueue As Queue
                Private _asciData As String = ""
                Private _BaseClockFrequency As Double
                Private _ClockDivider As List(Of Double)

                '--- Channels of the device ---
                Private ch0 As DI149AnalogVoltageIn
                Private ch1 As DI149AnalogVoltageIn
                Private ch2 As DI149AnalogVoltageIn
                Private ch3 As DI149AnalogVoltageIn
                Private ch4 As DI149AnalogVoltageIn
                Private ch5 As DI149AnalogVoltageIn
                Private ch6 As DI149AnalogVoltageIn
                Private ch7 As DI149AnalogVoltageIn
                Private ch8 As DI149DigitalIn
                Private ch9 As DI149FrequencyIn
                Private ch10 As DI149CounterIn
                Private ch11 As DI149DigitalOut

#End Region

                ''' <summary>
                ''' Creates a new instance of the DI149 class.
                ''' </summary>
                ''' <remarks></remarks>
                Public Sub New()

                        ' Assigned through the property so the OnNewData handler is attached to
                        ' this connection too.
                        Me.Connection = New UsbConnection(GetType(DI149))

                        Array.Clear(_Channels, 0, _Channels.Count)

                        '--- Initialize channels
                        ch0 = New DI149AnalogVoltageIn(Me)
                        ' Each channel's number is set equal to its slot, because acquisition
                        ' looks channels up by number.
                        ch0._Number = 0
                        Me._Channels(0) = ch0

                        ch1 = New DI149AnalogVoltageIn(Me)
                        ch1._Number = 1
                        Me._Channels(1) = ch1

                        ch2 = New DI149AnalogVoltageIn(Me)
                        ch2._Number = 2
                        Me._Channels(2) = ch2

                        ch3 = New DI149AnalogVoltageIn(Me)
                        ch3._Number = 3
                        Me._Channels(3) = ch3

                        ch4 = New DI149AnalogVoltageIn(Me)
                        ch4._Number = 4
                        Me._Channels(4) = ch4

                        ch5 = New DI149AnalogVoltageIn(Me)
                        ch5._Number = 5
                        Me._Channels(5) = ch5

                        ch6 = New DI149AnalogVoltageIn(Me)
                        ch6._Number = 6
                        Me._Channels(6) = ch6

                        ch7 = New DI149AnalogVoltageIn(Me)
                        ch7._Number = 7
                        Me._Channels(7) = ch7

                        ch8 = New DI149DigitalIn(Me)
                        ch8._Number = 8
                        Me._Channels(8) = ch8

                        ch9 = New DI149FrequencyIn(Me)
                        ch9._Number = 9
                        Me._Channels(9) = ch9

                        ch10 = New DI149CounterIn(Me)
                        ch10._Number = 10
                        Me._Channels(10) = ch10

                        ch11 = New DI149DigitalOut(Me)
                        ch11._number = 11
                        Me._Channels(11) = ch11


                        Me._SampleRate = 100 ' default sample rate
                        Me._Description = "" ' empty description string
                        Me._Running = False ' device is not currently running
                        Me._acquiring = False
                        Me._availableScans = 0
                        Me._newDataMinimum = 0
                        ' The divider 7500 equals 750000 / 100, the counter for the default sample
                        ' rate.
                        Me._BaseClockFrequency = 750000
                        Me._ClockDivider = New List(Of Double)
                        Me._ClockDivider.Add(7500.0)

                        Me._serialNumber = ""

                End Sub

                ''' <summary>
                ''' Grabs cal data for all channels and forms linear calibration constants. This first version derives input voltage 
                ''' using channel input range.  Only enabled channels will be read.
                ''' </summary>
                ''' <param name="scanList"></param>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer

                        ' Only channels in the given list, which Start passes as _scanList,
                        ' receive slopes.
                        For Each channel As IChannel In scanList
                                ' Take care of analog-in calibration constants if necessary
                                If GetType(Pribero.Channels.IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                                        Dim fs As Double
                                        Dim os As Double
                                        Dim slope As Double
                                        Dim range As Range(Of Double) = CType(channel, DI149AnalogVoltageIn).InputRange

                                        fs = range.Maximum
                                        os = range.Minimum

                                        ' Twelve-bit analog readings give 4096 steps. For example,
                                        ' a range of −10 to 10 gives 20 / 4096, about 0.00488 per
                                        ' count.
                                        slope = (fs - os) / 4096
                                        CType(channel, DI149AnalogVoltageIn)._slope = slope
                                End If
                                ' Take care of frequency-in calibration constants if necessary
                                If GetType(Pribero.Channels.IFrequency).IsAssignableFrom(channel.GetType) Then

                                        Dim fs As Double
                                        Dim os As Double
                                        Dim slope As Double
                                        Dim range As Range(Of Double) = CType(channel, DI149FrequencyIn).InputRange

                                        fs = range.Maximum
                                        os = range.Minimum

                                        ' Fourteen-bit frequency readings give 16384 steps from
                                        ' zero. For example, a maximum of 10000 gives about 0.61
                                        ' per count.
                                        slope = fs / 16384
                                        CType(channel, DI149FrequencyIn)._slope = slope
                                End If
                        Next

                        ' Returns 0 once every listed channel has been visited. A failed cast
                        ' throws instead of returning.
                        Return 0

                End Function
        End Class

End Namespace
