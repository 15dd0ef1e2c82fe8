' Drives a USB-attached acquisition device over an ASCII command protocol: it configures the clock
' and scan list, starts streaming, and decodes the incoming two-byte samples into one interleaved
' ring buffer and into each channel's own ring. The constructor builds fourteen channel objects
' and hooks the connection's NewData event, so incoming bytes flow through OnNewData into
' ProcessBinaryData, which raises Gap and NewData for consumers. Start resets every index, derives
' SF, AF and Sinc4 from the requested rate, and sends xrate, the chn and dchn scan-list commands
' and start, in that order. The head, tail and wrap-count fields are shared by ProcessBinaryData
' and CalculateAvailableScans and are read under SyncLock Me. Readers then pull data with
' GetInterleavedData, with each channel's GetData, or with NumberOfScansAvailable.
Imports System.Threading
Imports System.IO.Ports
Imports Pribero.Devices
Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices
    Public Class DI808
        Implements IDevice
        ''' <summary>
        ''' Flash offset used by the Description setter; 1024 Mod 512 is 0, so StoreToFlash writes
        ''' the 16 description bytes from the start of the sector at address 1024.
        ''' </summary>
        Const DI808_DESCRIPTION_OFFSET = 1024
        Friend Const ModelName As String = "DI-808"

        ''' <summary>
        ''' Requested per-channel rate that Start hands to DeriveSampleRate; it is Friend so channel
        ''' or device setup code in the assembly can set it before Start.
        ''' </summary>
        Friend _SampleRatePerChannel As Double
        ''' <summary>
        ''' Fourteen slots indexed by channel number: 0 to 7 start as analog voltage inputs and 8 to
        ''' 13 as digital inputs, and ProcessBinaryData relies on index equal to Number.
        ''' </summary>
        Dim _Channels(13) As IChannel
        Dim _Description As String
        Dim _Running As Boolean

        ''' <summary>
        ''' Assigned only through the Connection property, whose setter also attaches OnNewData to
        ''' this connection's NewData event.
        ''' </summary>
        Public WithEvents _Connection As UsbConnection
        Friend _commandBuffer() As Byte
        Dim _acquiring As Boolean = False
        ''' <summary>
        ''' Interleaved ring of decoded samples, sized in Start to _channelsEnabled times
        ''' DEFAULT_DATA_BUFFER_SIZE, so each scan fills _channelsEnabled consecutive slots and the
        ''' length is always a whole number of scans.
        ''' </summary>
        Dim _DataBuffer() As Short
        ''' <summary>
        ''' Samples per scan; Start sets it from the scan-list size, and ProcessBinaryData and
        ''' CalculateAvailableScans divide by it.
        ''' </summary>
        Friend _channelsEnabled As Integer = 0
        Dim _channelCounter As Integer = 0
        ''' <summary>
        ''' Next slot ProcessBinaryData will write in _DataBuffer; it is published only after a
        ''' whole batch is decoded.
        ''' </summary>
        Dim _headIndex As Integer = 0
        ''' <summary>
        ''' Oldest unread slot of _DataBuffer; ProcessBinaryData pushes it forward by one when the
        ''' head lands on it.
        ''' </summary>
        Friend _interleavedTailIndex As Integer = 0
        ''' <summary>
        ''' Number of times the head has wrapped around _DataBuffer; CalculateAvailableScans
        ''' compares it with _previousWrapCount to tell a full buffer from a partly filled one.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _availableScans As Integer = 0
        ''' <summary>
        ''' NewData is raised only when at least this many scans are available; with the default 0
        ''' every batch that decodes a scan raises it.
        ''' </summary>
        Dim _newDataMinimum As Integer = 0
        ''' <summary>
        ''' Enabled channels in ascending channel number; the sample at position k within a scan
        ''' belongs to _scanList(k).
        ''' </summary>
        Friend _scanList As List(Of IChannel)
        Private _gainList() As Double
        Private _offsetList() As Double
        Private _asciData As String = ""
        Dim _digitalChannelEnabled As Boolean = False
        ''' <summary>
        ''' Clock from which every rate is divided: DeriveSampleRate and Start use the literal 8000,
        ''' and GetActualSampleRate uses this field.
        ''' </summary>
        Private _BaseClockFrequency As Double = 8000.0#
        ''' <summary>
        ''' Single-entry divider list exposed, as a copy, through BurstRateDivider.
        ''' </summary>
        Private _ClockDivider As List(Of Double)

        ''' <summary>
        ''' Named references that mirror _Channels(0) to _Channels(13); ChangeChannelType replaces
        ''' both together.
        ''' </summary>
        Dim ch0 As IChannel '1
        Dim ch1 As IChannel '2
        Dim ch2 As IChannel '3
        Dim ch3 As IChannel '4
        Dim ch4 As IChannel '5
        Dim ch5 As IChannel
        Dim ch6 As IChannel
        Dim ch7 As IChannel
        Dim ch8 As IChannel
        Dim ch9 As IChannel
        Dim ch10 As IChannel
        Dim ch11 As IChannel
        Dim ch12 As IChannel
        Dim ch13 As IChannel

        Dim _serialNumber As String
        ''' <summary>
        ''' Clock settings written by DeriveSampleRate through ByRef in Start, then packed into the
        ''' xrate command and reused by GetActualSampleRate.
        ''' </summary>
        Friend _SF As Integer
        Friend _AF As Integer
        Friend _Sinc4 As Integer

        Public Sub New()

            ' Going through the property rather than the field also attaches OnNewData to the new
            ' connection.
            Connection = New UsbConnection(GetType(DI808))
            _scanList = New List(Of IChannel)

            Array.Clear(_Channels, 0, _Channels.Count)
            ' Each channel gets its number right after construction, since SetUpScanList builds
            ' device keys from Number and ProcessBinaryData finds channels by it.
            ch0 = New DI808AnalogVoltageIn(Me) : CType(ch0, DI808AnalogVoltageIn)._Number = 0 : _Channels(0) = ch0 '1
            ch1 = New DI808AnalogVoltageIn(Me) : CType(ch1, DI808AnalogVoltageIn)._Number = 1 : _Channels(1) = ch1 '2
            ch2 = New DI808AnalogVoltageIn(Me) : CType(ch2, DI808AnalogVoltageIn)._Number = 2 : _Channels(2) = ch2 '3
            ch3 = New DI808AnalogVoltageIn(Me) : CType(ch3, DI808AnalogVoltageIn)._Number = 3 : _Channels(3) = ch3 '4
            ch4 = New DI808AnalogVoltageIn(Me) : CType(ch4, DI808AnalogVoltageIn)._Number = 4 : _Channels(4) = ch4 '5
            ch5 = New DI808AnalogVoltageIn(Me) : CType(ch5, DI808AnalogVoltageIn)._Number = 5 : _Channels(5) = ch5
            ch6 = New DI808AnalogVoltageIn(Me) : CType(ch6, DI808AnalogVoltageIn)._Number = 6 : _Channels(6) = ch6
            ch7 = New DI808AnalogVoltageIn(Me) : CType(ch7, DI808AnalogVoltageIn)._Number = 7 : _Channels(7) = ch7
            ' Slots 8 to 13 are digital and stay so; ChangeChannelType can only swap slots 0 to 3.
            ch8 = New DI808DigitalIn(Me) : CType(ch8, DI808DigitalIn)._Number = 8 : _Channels(8) = ch8
            ch9 = New DI808DigitalIn(Me) : CType(ch9, DI808DigitalIn)._Number = 9 : _Channels(9) = ch9
            ch10 = New DI808DigitalIn(Me) : CType(ch10, DI808DigitalIn)._Number = 10 : _Channels(10) = ch10
            ch11 = New DI808DigitalIn(Me) : CType(ch11, DI808DigitalIn)._Number = 11 : _Channels(11) = ch11
            ch12 = New DI808DigitalIn(Me) : CType(ch12, DI808DigitalIn)._Number = 12 : _Channels(12) = ch12
            ch13 = New DI808DigitalIn(Me) : CType(ch13, DI808DigitalIn)._Number = 13 : _Channels(13) = ch13

            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0

            _BaseClockFrequency = 8000.0#
            _ClockDivider = New List(Of Double)
            ' The divider list holds one value, 80, and nothing in this class changes it.
            _ClockDivider.Add(80)
            _serialNumber = ""
        End Sub

        Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                ' A new list on each call: callers cannot replace slots, but they share the same
                ' channel objects, and a list taken before ChangeChannelType keeps the old object.
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
            Get
                Return _Running
            End Get
        End Property

        Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
            Get
                Return _BaseClockFrequency
            End Get
        End Property

        Public ReadOnly Property BurstRateDivider() As List(Of Double) Implements IDevice.BurstRateDivider
            Get
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

        Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
            Get
                ' The serial number is fetched once and cached; if the device returns nothing the
                ' cache stays empty and the next read queries again.
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            End Get
        End Property

        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As IConnection)
                ' The cast makes any other IConnection implementation throw here, and each
                ' assignment attaches OnNewData to the newly assigned connection.
                _Connection = CType(value, UsbConnection)
                AddHandler _Connection.NewData, AddressOf OnNewData
            End Set
        End Property

        Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        ''' <summary>
        ''' Count of whole interleaved scans ready to read, computed under the same lock
        ''' ProcessBinaryData holds while it moves the indices.
        ''' </summary>
        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                Dim result As Integer
                SyncLock Me 'avoid read/run race condition
                    result = CalculateAvailableScans()
                End SyncLock
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Only slots 0 to 3 can switch between analog voltage and thermocouple input; any other
        ''' slot or type returns False and leaves the channel unchanged. The switch builds a fresh
        ''' object, so the old channel's settings and buffer are not carried over.
        ''' </summary>
        Public Function ChangeChannelType(number As Integer, newType As Type) As Boolean Implements IDevice.ChangeChannelType
            If newType Is GetType(DI808AnalogVoltageIn) Then
                Select Case number
                    Case 0 : ch0 = New DI808AnalogVoltageIn(Me) : CType(ch0, DI808AnalogVoltageIn)._Number = 0 : _Channels(0) = ch0
                    Case 1 : ch1 = New DI808AnalogVoltageIn(Me) : CType(ch1, DI808AnalogVoltageIn)._Number = 1 : _Channels(1) = ch1
                    Case 2 : ch2 = New DI808AnalogVoltageIn(Me) : CType(ch2, DI808AnalogVoltageIn)._Number = 2 : _Channels(2) = ch2
                    Case 3 : ch3 = New DI808AnalogVoltageIn(Me) : CType(ch3, DI808AnalogVoltageIn)._Number = 3 : _Channels(3) = ch3
                    Case Else : Return (False)
                End Select
                Return (True)
            End If
            If newType Is GetType(DI808ThermocoupleIn) Then
                Select Case number
                    Case 0 : ch0 = New DI808ThermocoupleIn(Me) : CType(ch0, DI808ThermocoupleIn)._Number = 0 : _Channels(0) = ch0
                    Case 1 : ch1 = New DI808ThermocoupleIn(Me) : CType(ch1, DI808ThermocoupleIn)._Number = 1 : _Channels(1) = ch1
                    Case 2 : ch2 = New DI808ThermocoupleIn(Me) : CType(ch2, DI808ThermocoupleIn)._Number = 2 : _Channels(2) = ch2
                    Case 3 : ch3 = New DI808ThermocoupleIn(Me) : CType(ch3, DI808ThermocoupleIn)._Number = 3 : _Channels(3) = ch3
                    Case Else : Return (False)
                End Select
                Return (True)
            End If

            Return (False)
        End Function

        ''' <summary>
        ''' Any exception from the connection becomes GeneralFailure, and success means the
        ''' connection reports IsConnected afterwards.
        ''' </summary>
        Public Function Connect() As Pribero.Devices.StartResultCode
            Try
                _Connection.Connect()
                If _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function


        ''' <summary>
        ''' Mirrors Connect: success means the connection no longer reports IsConnected, and any
        ''' exception becomes GeneralFailure.
        ''' </summary>
        Public Function Disconnect() As Pribero.Devices.StartResultCode
            Try
                _Connection.Disconnect()
                If Not _Connection.IsConnected Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        Public Function Start() As Pribero.Devices.StartResultCode Implements Pribero.Devices.IDevice.Start
            Dim cmd As String
            Dim found As Boolean = False
            ' Clearing the interleaved indices and each channel's ring here means every run starts
            ' with an empty buffer and wrap count 0.
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _previousWrapCount = 0
            _currentWrapCount = 0
            _asciData = ""
            ResetChannels()
            Dim answer As String
            Dim temp As Integer
            Dim sw As Stopwatch
            Dim rate As Integer
            Dim buffer() As Byte
            Dim data As String

            ' The analog slot count, together with _SampleRatePerChannel, sets SF, AF and Sinc4
            ' through DeriveSampleRate.
            temp = GetMaxChannelsEnabled()
            DeriveSampleRate(_SampleRatePerChannel, temp, _SF, _AF, _Sinc4)
            ' Packs the three settings into one number: with Sinc4 0, AF 5 and SF 99 this gives 5
            ' * 256 + 99 = 1379.
            temp = (_Sinc4 * 4096) + (_AF * 256) + _SF

            ' Integer division of the 8000 clock by the same factors DeriveSampleRate used; SF 99
            ' and AF 5 give 8000 \ 800 = 10.
            If _AF = 0 Then
                rate = 8000 \ (_SF + 1)
            Else
                rate = 8000 \ ((_SF + 1) * (_AF + 3))
            End If

            ' Slow settings would give a small or zero second argument, so it is floored at 5.
            If rate < 5 Then
                rate = 5
            End If

            ' Str puts a leading space before a positive number, so 1379 and 10 give "xrate 1379
            ' 10" followed by a carriage return.
            cmd = "xrate" & Str(temp) & " " & Str(rate) & Chr(13)

            Dim commandBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(cmd)
            _Connection.Write(commandBuffer, 0, Len(cmd))
            ' The pause gives the device time to take the rate command before the scan-list
            ' commands follow.
            System.Threading.Thread.Sleep(100)

            ' If no channel is enabled, SetUpScanList returns 0 and _channelsEnabled keeps its
            ' value from the previous run.
            temp = SetUpScanList()
            If temp > 0 Then
                _channelsEnabled = temp
            End If

            ' Room for DEFAULT_DATA_BUFFER_SIZE scans of _channelsEnabled samples each, which
            ' keeps the buffer length a multiple of the scan width.
            temp = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
            ReDim _DataBuffer(0 To temp - 1)

            System.Threading.Thread.Sleep(100) 'goes with below
            ' Each analog or thermocouple channel's slope and offset are set from its current
            ' input range before data starts.
            temp = CalculateCalConstants(_scanList)

            ' Reads and discards any replies to the setup commands, so they are not taken as
            ' sample bytes or as the start echo.
            If _Connection.Available > 0 Then
                Dim buflen As Integer = _Connection.Available
                Dim buf2(0 To buflen - 1) As Byte
                Dim temp2 As Integer = _Connection.Read(buf2, 0, buflen)
                data = System.Text.Encoding.ASCII.GetString(buf2)
            End If

            ' The device echoes "start" and a carriage return; the loop below reads one byte at a
            ' time until the echo is complete or COMMAND_TIMEOUT milliseconds pass.
            cmd = "start" & Chr(13)
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
            ' wait for echo
            ReDim buffer(0 To 0)
            answer = ""
            sw = New Stopwatch
            sw.Start()
            While (Not found) And (sw.ElapsedMilliseconds < COMMAND_TIMEOUT)
                System.Threading.Thread.Sleep(5)
                If _Connection.Available > 0 Then
                    temp = _Connection.Read(buffer, 0, 1)
                    answer = answer & System.Text.Encoding.ASCII.GetString(buffer)
                    If answer = cmd Then found = True
                    For i = 0 To Len(answer) - 1
                        ' As soon as the collected text stops matching the start of the command,
                        ' it is discarded and matching begins again from the next byte.
                        If answer.Substring(0) <> cmd.Substring(0, Len(answer)) Then answer = ""
                    Next
                End If
            End While

            ' These flags are set only after the echo wait, so OnNewData ignores NewData events
            ' raised during setup; the run is marked started and Success is returned whether or
            ' not the echo was seen.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success
        End Function

        Public Sub [Stop]() Implements Pribero.Devices.IDevice.Stop
            ' Clearing the flags first makes OnNewData skip any event that arrives while the stop
            ' command is in flight.
            _acquiring = False
            _Running = False
            ' Binary-style command with a leading zero byte, unlike the carriage-return-terminated
            ' text commands used in Start.
            Dim cmd As String = Chr(0) & "S0"
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
            System.Threading.Thread.Sleep(100)

            ' After the 100 ms wait, whatever the device sent is read and dropped so the next
            ' Start begins with an empty input buffer.
            If _Connection.Available > 0 Then
                Dim buflen As Integer = _Connection.Available
                Dim buf2(0 To buflen) As Byte
                _Connection.Read(buf2, 0, buflen)
            End If

        End Sub

        ''' <summary>
        ''' Retrieve an interleaved block of data. Channels are ordered from lowest to highest.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="buffer"></param>
        ''' <param name="offset"></param>
        ''' <param name="scans">Number of scans to retrieve.</param>
        ''' <returns>Number of scans processed.</returns>
        Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer, scans As Integer) As Integer Implements IDevice.GetInterleavedData
            ' Gathers scans samples from each enabled channel in channel-number order, one queue
            ' per channel, then deals them out scan by scan into buffer starting at offset. Any
            ' exception, including one from SetValue with a mismatched type, makes the method
            ' return -1.
            Try
                Dim channelData() As Short
                Dim channelQueue As Queue(Of Short)
                Dim i As Integer
                Dim j As Integer
                Dim index As Integer = offset
                Dim availableScans As Integer = 0

                'if there is not enough data wait until there is
                Dim list As New List(Of Queue(Of Short))

                Dim inputChannel As IIn
                ' Channels lists slots 0 to 13 in order, so the interleaved order matches the
                ' ascending-number order of _scanList.
                For Each inputChannel In Channels
                    If inputChannel.Enabled Then
                        ' Blocks the calling thread, without sleeping, until this channel reports
                        ' at least scans samples.
                        While availableScans < scans
                            availableScans = inputChannel.Available()
                        End While
                        ReDim channelData(0 To scans)
                        inputChannel.GetData(channelData, 0, scans)

                        channelQueue = New Queue(Of Short)(channelData)
                        list.Add(channelQueue)
                    End If
                Next

                ' With two channels A and B and scans 3, buffer receives A0 B0 A1 B1 A2 B2 from
                ' offset onward. The inner loop takes its width from _channelsEnabled, not from
                ' the number of queues built.
                For i = 0 To scans - 1
                    For j = 0 To _channelsEnabled - 1
                        buffer.SetValue(list(j).Dequeue(), index)
                        index += 1
                    Next
                Next
                ' After a completed For loop, i equals scans, so that is the value returned on
                ' success.
                Return i
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        ''' <summary>
        ''' The getter always asks the device and does not return the value stored by the setter.
        ''' </summary>
        Public Property Description As String
            Get
                Return GetDescription()
            End Get
            Set(value As String)
                Dim temp As Integer
                Dim Data As String = ""
                ' The device field is exactly 16 characters: longer text is cut, shorter text is
                ' padded with spaces, so "Tank A" is stored with 10 trailing spaces.
                If value.Length > 16 Then
                    Data = value.Substring(0, 16)
                ElseIf value.Length < 16 Then
                    Data = value & Space(16 - value.Length)
                Else
                    Data = value
                End If
                ' Each character costs one flash command and a 100 ms pause, so a set takes over
                ' 1.6 seconds; the result of StoreToFlash is not checked.
                temp = StoreToFlash(Data, DI808_DESCRIPTION_OFFSET)
                _Description = Data
            End Set
        End Property

        ''' <summary>
        ''' Runs on the thread that raises the connection's NewData event; the 10 ms pause lets more
        ''' bytes build up so each pass decodes a larger batch.
        ''' </summary>
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            If _acquiring Then
                Thread.Sleep(10)
                Dim temp As Integer = ProcessBinaryData()
            End If
        End Sub

        ''' <summary>
        ''' Forwards a gap notice with the original event arguments and this device as the sender.
        ''' </summary>
        Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

        ''' <summary>
        ''' Returns the aggregate rate the chosen settings produce, while SF, AF and Sinc4 come back
        ''' through ByRef; Start uses only the ByRef outputs.
        ''' </summary>
        Public Function DeriveSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer, ByRef SF As Integer, ByRef AF As Integer, ByRef Sinc4 As Integer) As Double

            'This function finds the best combination of SF and AF values that will give a sample 
            'Rate per channel as close as possible to the SampleRate parameter passed to the function. 
            'It also returns the SF and AF values that created this rate. If the rate returned is not 
            'equal to the rate passed in, then the SampleRate passed is not possible given the 
            'resolution limitations of SF and AF.

            Dim tempSF As Integer
            Dim tempAF As Integer
            Dim tempRate As Double = SampleRate   'hold this value for later
            Dim ChannelRate As Double       'smallest rate difference found so far
            Dim SF_Fraction As Double

            ChannelRate = 10000

            ' With more than one channel the target is scaled by 10 before the branch tests and
            ' formulas below.
            If ChannelCount > 1 Then tempRate = SampleRate * 10


            'We can make a special case for the extended sample rate range
            'ChannelCount must be 1 when SampleRate is over 64Hz ( of course )
            If tempRate > 64 And ChannelCount = 1 Then
                'This is how I think the new unlevel clock should be calculated
                SF_Fraction = (8000 / tempRate) - 1
                ' A single channel asking for 100 Hz gives 8000 / 100 - 1 = 79, and 8000 / 80
                ' returns exactly 100.
                SF_Fraction = Math.Round(SF_Fraction, MidpointRounding.AwayFromZero)
                tempAF = 0                                          ' AF will always be 0
                tempSF = CInt(SF_Fraction)                     ' take the rounded value for SF


                'Unlevel Clocking for ADC on the DI-145
            ElseIf tempRate * 10 * ChannelCount >= 500 And ChannelCount > 1 Then
                'This is how I think the new unlevel clock should be calculated
                SF_Fraction = (8000 / tempRate / ChannelCount) - 1
                ' For 10 Hz on four channels tempRate is 100, the test gives 100 * 10 * 4 = 4000,
                ' and SF is 8000 / 100 / 4 - 1 = 19, so the function returns 8000 / 20 = 400. A
                ' slow multi-channel target, such as 1 Hz on two channels (10 * 10 * 2 = 200),
                ' goes to the search below.
                SF_Fraction = Math.Round(SF_Fraction, MidpointRounding.AwayFromZero)
                tempAF = 0                                          ' AF will always be 0
                tempSF = CInt(SF_Fraction)                     ' take the rounded value for SF


            Else
                ' Slow path: tries AF 1..15 and keeps the pair whose rate 8000 / (SF + 1) / (AF +
                ' 3) is closest to the target rate. For 10 Hz on one channel, AF 5 and SF 99 give
                ' exactly 10, which ends the search.
                For afIndex As Integer = 1 To 15
                    'This is how I think the new unlevel clock should be calculated
                    SF_Fraction = (8000 / tempRate / (afIndex + 3)) - 1

                    SF_Fraction = Math.Round(SF_Fraction, MidpointRounding.AwayFromZero)
                    ' Bounding SF at 123 caps the divisor for each AF, so very low targets settle
                    ' on the AF that comes closest with SF 123.
                    If SF_Fraction > 123.0 Then SF_Fraction = 123.0 'clamp SF value at 123
                    Dim difference As Double = tempRate - (8000 / (SF_Fraction + 1) / (afIndex + 3))
                    If difference = 0 Then
                        tempAF = afIndex
                        tempSF = CInt(SF_Fraction)
                        Exit For      'we found exact rate, nothing more to do.
                    Else
                        ' ChannelRate starts at 10000, so the first candidate is always kept and
                        ' a later one only if its error is smaller.
                        If Math.Abs(difference) < Math.Abs(ChannelRate) Then
                            ChannelRate = difference
                            tempAF = afIndex
                            tempSF = CInt(SF_Fraction)
                        End If
                    End If
                Next
            End If
            ' The ByRef outputs are written only after the branch has chosen tempSF and tempAF; AF
            ' stays 0 in both fast paths.
            SF = tempSF
            AF = tempAF
            If AF = 0 Then
                ' SF has a floor of 3 when AF is 0, which caps this formula at 8000 / 4 = 2000 Hz.
                ' SF below 16 turns Sinc4 on, and 16 or more turns it off.
                If SF < 3 Then SF = 3
                ' SF 19 from the four-channel example is 16 or more, so Sinc4 is 0; SF 7 would
                ' turn it on.
                If SF < 16 Then Sinc4 = 1 Else Sinc4 = 0
                ' This is the aggregate rate across all channels, not the per-channel rate.
                Return (8000 / (SF + 1))
            Else
                Sinc4 = 0
                Return (8000 / (AF + 3) / (SF + 1))
            End If

            '--8k------------
            'AF=0; SF=0; Sinc4=0 gives 8000 Hz and Step=4098
            'AF=0; SF=1; Sinc4=1 gives 2000 Hz and Step=4096
            'AF=0; SF=2; Sinc4=1 gives 1333.33 Hz and step=4104
            'AF=0; SF=3; Sinc4=0 gives 1000 Hz and Step 3
            '----------------

            'AGGREGATE RATES:
            'Extended Sample Rate (64Hz to 8kHz):
            '   AF = 0; SF = 0 ; Sinc4 = 0 : gives 8000 Hz
            '   AF = 0; SF = 1 ; Sinc4 = 1 : gives 4000 Hz
            '   AF = 0; SF = 2 ; Sinc4 = 1 : 
            '   ......
            '   AF = 0; SF = 124 ; Sinc4 = 0 : gives 64.0416 Hz

            'PER CHANNEL RATES:
            'Unlevel Clocking for eight channel ADC on DI-145 or 
            'fifteen DI-808(s) on one USB churn (Maximal Configuration):
            '   Valid SampleRate values would be in multiples of .0625 ex: .0625 .125 .25 .5 1.0 2.0 5 etc...
            'MAXIMUM RATE - AF = 200 (ie. tempAF = 1); at SF = 0 (ie. tempSF = 3) : gives 500Hz
            '********** STARTING HERE ARE THE ONLY PER CHANNEL SAMPLE RATES WHEN USING THE UNLEVEL CLOCK ********
            ' AF = 200; SF = 3 ; 500Hz
            ' AF = 300; SF = 5 ; 250Hz
            ' AF = 400; SF = 7 ; 125Hz
            ' AF = 600; SF = 11 ; 62.5Hz
            '********** And then this pattern continues until minimum using only these values *****
            ' AF = 1800; SF = 35 ; 7.8125Hz
            '*********** MINIMIMUM RATE -  AF = 5200; SF = 99 ; at tempAF = 14 and tempSF = 99
            '             gives 2.4111...996hz * 8 channels = 989.8467634

        End Function

        ''' <summary>
        ''' Works from the _SF and _AF left by the last DeriveSampleRate call and spreads that clock
        ''' over ChannelCount; SF 19, AF 0 and four channels give 8000 / 20 / 4 = 100 Hz. A count of
        ''' zero or less returns -1.
        ''' </summary>
        Friend Function GetActualSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer) As Double
            Dim result As Double = 0
            If ChannelCount > 0 Then
                If _AF > 0 Then
                    'ClockFrequency is divided by multipliers and divisors to get final rate
                    result = _BaseClockFrequency / (_SF + 1) / (_AF + 3)
                    Return (result / ChannelCount)  'distribute clock pulses over all the channels
                Else
                    'ClockFrequency is divided by multipliers and divisors to get final rate
                    result = _BaseClockFrequency / (_SF + 1)
                    Return (result / ChannelCount)  'distribute clock pulses over all the channels
                End If
            Else
                Return -1
            End If

        End Function


        ''' <summary>
        ''' Counts the Enabled flags of slots 0 to 7 in two groups of four. The counter is not reset
        ''' between groups, so the result is the total enabled among 0 to 7: channels 0, 1 and 5
        ''' give 2 after the first group and 3 at the end. Digital slots 8 to 13 are not counted.
        ''' </summary>
        Friend Function GetMaxChannelsEnabled() As Integer

            Dim counter As Integer = 0                  ' will tell us how many channels are enabled
            Dim result As Integer = 0                  ' will tell us the channel count with the most enabled bits
            For i As Integer = 0 To 1             ' outer loop scans through analog, then digital, port
                For j As Integer = 0 To 3    ' inner loop scans each individual channel for Enabled setting
                    If Channels(i * 4 + j).Enabled = True Then
                        counter += 1                         ' inner loop adds one
                    End If
                Next
                If counter > result Then              ' after inner loop evaluation, check to see if channel is max
                    result = counter
                End If
            Next
            Return result

        End Function

#Region "Private"

        ''' <summary>
        ''' Turns the interleaved head and tail and the two wrap counts into a number of whole
        ''' scans. Both callers hold SyncLock Me, so the indices cannot move during the calculation.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer

            Dim tempint As Integer

            Try
                If _channelsEnabled = 0 Then
                    Return (0)
                ElseIf _channelsEnabled < 0 Then
                    Return (-1)
                End If

                ' Equal wrap counts mean the head has not lapped since the reference point; older
                ' counts mean the buffer is treated as full; a previous count above the current
                ' one is reported as -1.
                Select Case _previousWrapCount
                    Case _currentWrapCount
                        ' With head 40, tail 10 and 3 channels, (40 - 10) \ 3 gives 10 scans; a
                        ' head behind the tail is clamped to 0.
                        tempint = ((_headIndex - _interleavedTailIndex) \ _channelsEnabled)
                        If tempint < 0 Then tempint = 0
                        Return (tempint)
                    Case Is < _currentWrapCount - 1
                        tempint = DEFAULT_DATA_BUFFER_SIZE
                        If tempint < 0 Then tempint = 0
                        Return (tempint)
                    ' Exactly one wrap behind: a head at or past the tail means the whole ring is
                    ' unread, otherwise only the gap is missing.
                    Case Is < _currentWrapCount
                        If _headIndex >= _interleavedTailIndex Then
                            Return (DEFAULT_DATA_BUFFER_SIZE)
                        Else
                            ' Integer division binds tighter than subtraction, so tail 30, head 12
                            ' and 3 channels give DEFAULT_DATA_BUFFER_SIZE - 6.
                            tempint = (DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                            If tempint < 0 Then tempint = 0
                            Return (tempint)
                        End If
                    Case Else
                        Return (-1)
                End Select

            Catch ex As Exception
                Return (-1)
            End Try
        End Function

        ''' <summary>
        ''' Sends the read command, waits a fixed 100 ms and takes whatever has arrived on the
        ''' serial port as one reply.
        ''' </summary>
        Private Function GetDescription() As String
            Dim cmdString As String = Chr(0) & "A9"
            Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(cmdString)
            _Connection.Write(cmdBuffer, 0, Len(cmdString))
            System.Threading.Thread.Sleep(100)
            ' Bytes are taken straight from the underlying serial port instead of through the
            ' connection's Read.
            cmdString = _Connection._SerialPort.ReadExisting
            If Len(cmdString) >= 19 Then
                Try
                    ' The 16 description characters follow the two-character marker. Without the
                    ' marker IndexOf gives -1 and the text starts at index 1, and a reply too
                    ' short for the substring throws and yields an empty string.
                    Dim i As Integer = cmdString.IndexOf("A9")
                    cmdString = cmdString.Substring(i + 2, 16)
                Catch ex As Exception
                    cmdString = ""
                End Try
            Else
                cmdString = ""
            End If
            Return (cmdString)
        End Function

        ''' <summary>
        ''' Same request pattern as GetDescription: write, wait 100 ms, read everything that has
        ''' arrived.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim cmdString As String = Chr(0) & "N0"
            Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(cmdString)
            _Connection.Write(cmdBuffer, 0, Len(cmdString))
            System.Threading.Thread.Sleep(100)
            cmdString = _Connection._SerialPort.ReadExisting
            If Len(cmdString) >= 12 Then
                Try
                    Dim i As Integer = cmdString.IndexOf("N0")
                    ' The 8 serial characters start one position past the end of the marker; too
                    ' short a reply after the marker throws and yields an empty string.
                    cmdString = cmdString.Substring(i + 3, 8)
                Catch ex As Exception
                    cmdString = ""
                End Try
            Else
                cmdString = ""
            End If
            Return (cmdString)
        End Function
        ''' <summary>
        ''' Clears the scan list and zeroes each channel's ring head, tail, wrap counts and
        ''' available count, so no sample from an earlier run stays readable. Channels of any other
        ''' type are left as they are.
        ''' </summary>
        Private Function ResetChannels() As Integer
            Try
                _scanList.Clear()

                For Each c As IChannel In _Channels
                    If TypeOf (c) Is DI808AnalogVoltageIn Then
                        CType(c, DI808AnalogVoltageIn)._headIndex = 0
                        CType(c, DI808AnalogVoltageIn)._tailIndex = 0
                        CType(c, DI808AnalogVoltageIn)._currentWrapCount = 0
                        CType(c, DI808AnalogVoltageIn)._previousWrapCount = 0
                        CType(c, DI808AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf (c) Is DI808DigitalIn Then
                        CType(c, DI808DigitalIn)._headIndex = 0
                        CType(c, DI808DigitalIn)._tailIndex = 0
                        CType(c, DI808DigitalIn)._currentWrapCount = 0
                        CType(c, DI808DigitalIn)._previousWrapCount = 0
                        CType(c, DI808DigitalIn)._Available = 0
                    ElseIf TypeOf (c) Is DI808ThermocoupleIn Then
                        CType(c, DI808ThermocoupleIn)._headIndex = 0
                        CType(c, DI808ThermocoupleIn)._tailIndex = 0
                        CType(c, DI808ThermocoupleIn)._currentWrapCount = 0
                        CType(c, DI808ThermocoupleIn)._previousWrapCount = 0
                        CType(c, DI808ThermocoupleIn)._Available = 0
                    End If
                Next
                Return (0)
            Catch ex As Exception
                Return (-1)
            End Try

        End Function
        ''' <summary>
        ''' Maps the 16384 counts onto each channel's current input range: slope is range width over
        ''' 16384, and offset is the midpoint. The type checks go by interface, and the casts then
        ''' expect the DI808 classes.
        ''' </summary>
        Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
            Dim result As Integer = 0

            For Each c As IChannel In scanList
                If GetType(IAnalogVoltage).IsAssignableFrom((c).GetType) = True Then
                    Dim fMax As Double = CType(c, DI808AnalogVoltageIn).InputRange.Maximum
                    Dim fMin As Double = CType(c, DI808AnalogVoltageIn).InputRange.Minimum

                    ' Each of the 16384 counts of a 14-bit sample spans an equal share of the input
                    ' range, and the offset is the range midpoint. A -10..10 V range gives about
                    ' 0.00122 V per count with offset 0.
                    Dim slope As Double = (fMax - fMin) / 16384.0#

                    CType(c, DI808AnalogVoltageIn)._slope = slope
                    CType(c, DI808AnalogVoltageIn)._offset = (fMax + fMin) / 2.0
                End If

                ' Thermocouple channels use the same count-to-range mapping from their own
                ' InputRange.
                If GetType(IThermocouple).IsAssignableFrom((c).GetType) = True Then
                    Dim fMax As Double = CType(c, DI808ThermocoupleIn).InputRange.Maximum
                    Dim fMin As Double = CType(c, DI808ThermocoupleIn).InputRange.Minimum

                    Dim slope As Double = (fMax - fMin) / 16384.0#

                    CType(c, DI808ThermocoupleIn)._slope = slope
                    CType(c, DI808ThermocoupleIn)._offset = (fMax + fMin) / 2.0
                End If
            Next
            ' result is never changed, so the function always returns 0.
            Return (result)
        End Function

        ''' <summary>
        ''' Reads only whole scans from the connection, decodes each 16-bit sample according to its
        ''' channel's type, and writes it both into the interleaved ring and into that channel's
        ''' ring at the scan's position. Afterwards it publishes the new head, recomputes the
        ''' available scans and raises NewData when the threshold is met. Any exception, including
        ''' NotImplementedException for an unknown channel type, returns -1.
        ''' </summary>
        Private Function ProcessBinaryData() As Integer

            Dim ScanCount As Integer
            Dim TempValue As Short
            Dim availableBytes As Integer
            Dim config As Boolean

            Dim newDataArgs As New NewDataEventArgs
            Dim gapArgs As New GapEventArgs

            config = _Channels(4).Enabled
            If config Then ' cool digital was enabled then 16 cause we read even port
                ScanCount = _channelsEnabled
            Else
                ScanCount = _channelsEnabled
            End If
            TempValue = 0
            Dim availableSamples As Integer

            ' With no enabled channels nothing is read, and the bytes stay in the connection.
            If ScanCount <= 0 Then
                Return (0)
            Else
                ' Only complete scans are read: 25 bytes with 3 channels give 25 \ 6 = 4 scans, so
                ' 12 samples (24 bytes) are read and 1 byte waits for the next call.
                ' availableBytes here counts samples, not bytes.
                availableSamples = _Connection.Available \ (2 * ScanCount)
                availableBytes = availableSamples * ScanCount
            End If

            Dim spaceleft As Integer = _DataBuffer.Count - _headIndex '' the rest of the array from here onward is available
            Dim i As Integer = 0
            ' The loop works on a local copy, so readers of _headIndex see only fully written
            ' batches.
            Dim headIndex = _headIndex
            Dim channel As Integer = 0

            Try
                If availableSamples >= 1 Then
                    ' Gap events are raised inside this lock, so their handlers run while it is
                    ' held.
                    SyncLock Me 'avoid read/run race condition
                        Dim data(0 To availableBytes * 2 - 1) As Byte
                        _Connection.Read(data, 0, availableBytes * 2)
                        ' i steps through the byte pairs of each sample; 12 samples run i from 0
                        ' to 22.
                        For i = 0 To (availableBytes - 1) * 2 Step 2
                            ' Position in the scan comes from headIndex Mod ScanCount. Gap fires
                            ' when the first sample of a scan has an odd low bit or any later
                            ' sample has an even one, and gives the interleaved position.
                            If headIndex Mod ScanCount = 0 Then
                                If data(i) Mod 2 = 1 Then ' GAP CHECK
                                    gapArgs.Position = headIndex
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            Else
                                If data(i) Mod 2 = 0 Then ' GAP CHECK
                                    gapArgs.Position = headIndex
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            End If

                            ' Slot k of each scan maps to the k-th enabled channel, found in
                            ' _Channels by its number.
                            channel = _scanList(headIndex Mod ScanCount).Number
                            If TypeOf _Channels(channel) Is DI808AnalogVoltageIn Then ' ANALOG
                                ' Bits 1 to 7 of the second byte become bits 7 to 13, and bits 1
                                ' to 7 of the first byte become bits 0 to 6, which makes a 14-bit
                                ' count from 0 to 16383. Subtracting 8192 centres it: bytes &H01,
                                ' &H80 give 0, and &HFF, &HFE give 8191.
                                _DataBuffer(headIndex) = CShort((((data(i + 1) And &HFE) << 6) Or ((data(i) >> 1) And &H7F)) - 8192)
                                ' headIndex \ ScanCount is the scan number, which stays below
                                ' DEFAULT_DATA_BUFFER_SIZE because the interleaved buffer holds
                                ' exactly that many scans.
                                CType(_Channels(channel), DI808AnalogVoltageIn)._channelBuffer(headIndex \ ScanCount) = _DataBuffer(headIndex)
                                Dim localHI As Integer = headIndex \ ScanCount + 1
                                If localHI >= DEFAULT_DATA_BUFFER_SIZE Then localHI = 0
                                CType(_Channels(channel), DI808AnalogVoltageIn)._headIndex = localHI
                                ' When the channel's head reaches its tail, the tail moves on by
                                ' one, dropping the oldest sample so the ring never looks empty
                                ' when it is full.
                                If CType(_Channels(channel), DI808AnalogVoltageIn)._tailIndex = CType(_Channels(channel), DI808AnalogVoltageIn)._headIndex Then
                                    CType(_Channels(channel), DI808AnalogVoltageIn)._tailIndex += 1
                                    If CType(_Channels(channel), DI808AnalogVoltageIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then CType(_Channels(channel), DI808AnalogVoltageIn)._tailIndex = 0  ' circle back if needed
                                End If

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  INCREMENT  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                'A node has been added to _Buffer... point to next empty node.
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                headIndex = Interlocked.Increment(headIndex)

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  DOES HEADINDEX NEED WRAPPING  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                If headIndex >= _DataBuffer.Length Then
                                    headIndex = 0 ' circle back to beginning of the array
                                    ' Each wrap of the interleaved buffer is one wrap of every
                                    ' channel ring, so the new count is copied to all channels at
                                    ' once.
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
                                    CopyWrapCountToChannels()
                                End If
                            ElseIf TypeOf _Channels(channel) Is DI808ThermocoupleIn Then
                                ' Thermocouple samples use the same 14-bit decode and per-channel
                                ' ring update as analog voltage.
                                _DataBuffer(headIndex) = CShort((((data(i + 1) And &HFE) << 6) Or ((data(i) >> 1) And &H7F)) - 8192)
                                CType(_Channels(channel), DI808ThermocoupleIn)._channelBuffer(headIndex \ ScanCount) = _DataBuffer(headIndex)
                                Dim localHI As Integer = headIndex \ ScanCount + 1
                                If localHI >= DEFAULT_DATA_BUFFER_SIZE Then localHI = 0
                                CType(_Channels(channel), DI808ThermocoupleIn)._headIndex = localHI
                                If CType(_Channels(channel), DI808ThermocoupleIn)._tailIndex = CType(_Channels(channel), DI808ThermocoupleIn)._headIndex Then
                                    CType(_Channels(channel), DI808ThermocoupleIn)._tailIndex += 1
                                    If CType(_Channels(channel), DI808ThermocoupleIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then CType(_Channels(channel), DI808ThermocoupleIn)._tailIndex = 0  ' circle back if needed
                                End If

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  INCREMENT  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                'A node has been added to _Buffer... point to next empty node.
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                headIndex = Interlocked.Increment(headIndex)

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  DOES HEADINDEX NEED WRAPPING  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                If headIndex >= _DataBuffer.Length Then
                                    headIndex = 0 ' circle back to beginning of the array
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
                                    CopyWrapCountToChannels()
                                End If

                            ElseIf TypeOf _Channels(channel) Is DI808DigitalIn Then
                                ' Keeps bit 1 of the second byte and moves bit 7 of the first byte
                                ' to bit 0, giving a value from 0 to 3; bytes &H80, &H02 give 3.
                                _DataBuffer(headIndex) = CShort(((data(i + 1) And &H2) Or ((data(i) And &H80) >> 7)))
                                CType(_Channels(channel), DI808DigitalIn)._channelBuffer(headIndex \ ScanCount) = _DataBuffer(headIndex)
                                ' Mod gives the same wrap to 0 that the analog branch does with
                                ' its explicit test.
                                CType(_Channels(channel), DI808DigitalIn)._headIndex = (headIndex \ ScanCount + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                                If CType(_Channels(channel), DI808DigitalIn)._tailIndex = CType(_Channels(channel), DI808DigitalIn)._headIndex Then
                                    CType(_Channels(channel), DI808DigitalIn)._tailIndex += 1
                                    If CType(_Channels(channel), DI808DigitalIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then CType(_Channels(channel), DI808DigitalIn)._tailIndex = 0  ' circle back if needed
                                End If

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  INCREMENT  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                'A node has been added to _Buffer... point to next empty node.
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                headIndex += 1

                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@  DOES HEADINDEX NEED WRAPPING  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                                If headIndex >= _DataBuffer.Length Then
                                    headIndex = 0 ' circle back to beginning of the array
                                    _currentWrapCount += 1
                                    CopyWrapCountToChannels()
                                End If
                            Else
                                Throw New NotImplementedException
                            End If

                        Next

                        ' Publishes the batch's final head for CalculateAvailableScans and
                        ' NumberOfScansAvailable.
                        _headIndex = headIndex

                        '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        '@@@@@@@@@@@@@@@  DOES HEADINDEX NEED WRAPPING  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        If headIndex >= _DataBuffer.Length Then
                            headIndex = 0 ' circle back to beginning of the array
                            _currentWrapCount += 1
                            CopyWrapCountToChannels()
                        End If

                        '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        '@@@@@@@@@@@@@@@  ACTUAL OVERWRITE HAPPENS HERE  @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        '@@@@@@@@@@@@@@@      HAS HEADINDEX OVERTAKEN INTERLEAVEDTAILINDEX?   @@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then _interleavedTailIndex = 0 ' circle back to beginning of the array


                        End If
                    End SyncLock

                    ' Recomputed under the lock so the stored count matches the indices just
                    ' published.
                    SyncLock Me 'avoid read/run race condition
                        _availableScans = CalculateAvailableScans()
                    End SyncLock

                    ' Raised outside the locks, and with the default minimum of 0 every batch that
                    ' decodes a scan reaches it.
                    If _availableScans >= _newDataMinimum Then
                        newDataArgs.ChannelsEnabled = ScanCount
                        newDataArgs.Scans = _availableScans
                        RaiseEvent NewData(Me, newDataArgs)
                    End If
                    ' Returns the number of samples decoded (scans times channels), 0 when no
                    ' whole scan was waiting.
                    Return (availableBytes)
                Else
                    Return (0)
                End If

            Catch ex As Exception
                Return (-1)
            End Try
        End Function

        ''' <summary>
        ''' Gives every channel, whatever its kind, the wrap count of the interleaved buffer, whose
        ''' wrap is also the wrap of each channel's ring.
        ''' </summary>
        Private Sub CopyWrapCountToChannels()
            ' Channels of any other kind keep their previous wrap count.
            For Each channel As IChannel In _Channels
                If TypeOf channel Is DI808AnalogVoltageIn Then CType(channel, DI808AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                If TypeOf channel Is DI808ThermocoupleIn Then CType(channel, DI808ThermocoupleIn)._currentWrapCount = _currentWrapCount
                If TypeOf channel Is DI808DigitalIn Then CType(channel, DI808DigitalIn)._currentWrapCount = _currentWrapCount
            Next
        End Sub
        ''' <summary>
        ''' Rebuilds _scanList from the enabled channels and sends one chn or dchn command for each,
        ''' pausing 100 ms after each command and discarding the reply. Disabled digital channels
        ''' get a removal command; disabled analog and thermocouple channels get none. Returns the
        ''' number of channels in the scan.
        ''' </summary>
        Private Function SetUpScanList() As Integer
            Dim channelKey As Integer
            _scanList.Clear()
            Dim analogCounter As Integer = 0
            Dim digitalCounter As Integer = 0
            Dim cmdString As String
            ' Walking slots 0 to 13 in order puts analog and thermocouple entries before digital
            ' ones in the scan list.
            For Each c As IChannel In _Channels
                If c.Enabled Then
                    If TypeOf c Is DI808AnalogVoltageIn Then
#Region "ANALOG - Make the K value and Sending Logic here"
                        _scanList.Add(c)
                        ' Gain index goes in the upper byte and channel number in the lower: gain
                        ' 2 on channel 3 gives 515, and setting &HE000 makes it 57859.
                        channelKey = ((CType(c, DI808AnalogVoltageIn)._gainIndex * 256) + c.Number)
                        channelKey = channelKey Or &HE000 'always set this
                        ' analogCounter is the position in the device's channel list, so the first
                        ' enabled channel gets position 0 whatever its number.
                        cmdString = "chn " & analogCounter & " " & channelKey.ToString & Chr(13)
                        analogCounter += 1
#End Region
                    ElseIf TypeOf c Is DI808ThermocoupleIn Then
#Region "THERMOCOUPLE - Make the K value and Sending Logic here"
                        _scanList.Add(c)
                        ' Same layout as the analog key with &H1000 added instead of &HE000: gain
                        ' 1 on channel 2 gives 4354.
                        channelKey = &H1000 + CType(c, DI808ThermocoupleIn)._gainIndex * 256 + c.Number 'Add the thermocouple flag
                        cmdString = "chn " & analogCounter & " " & channelKey.ToString & Chr(13)
                        analogCounter += 1
#End Region
                    ElseIf TypeOf c Is DI808DigitalIn Then
#Region "DIGITAL - Make the K value and Sending Logic here"
                        _scanList.Add(c)
                        ' Digital channels are numbered by their own counter in dchn commands,
                        ' starting at 0 with slot 8.
                        cmdString = "dchn " & digitalCounter.ToString & " " & "0" & Chr(13)
                        digitalCounter += 1
                        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                        ' Digital entries also advance analogCounter, but all analog slots come
                        ' before them in the walk.
                        analogCounter += 1
#End Region
                    End If
                    'WRITE BUFFER HERE
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                    ' Each command gets 100 ms before its reply is read and dropped, so fourteen
                    ' channels add about 1.4 seconds to Start.
                    System.Threading.Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        Dim buf2(0 To _Connection.Available) As Byte
                        Dim temp2 As Integer = _Connection.Read(buf2, 0, _Connection.Available)
                        Dim data As String = System.Text.Encoding.ASCII.GetString(buf2)
                    End If
                    'Send final Remove operations (to set the appropriate gain/range settings)
                ElseIf TypeOf c Is DI808DigitalIn Then
                    ' A disabled digital channel is sent -1 in place of 0 for its dchn position.
                    cmdString = "dchn " & digitalCounter.ToString & " -1" & Chr(13)
                    digitalCounter += 1
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdString), 0, Len(cmdString))
                    System.Threading.Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        Dim buf2(0 To _Connection.Available) As Byte
                        Dim temp2 As Integer = _Connection.Read(buf2, 0, _Connection.Available)
                        Dim data As String = System.Text.Encoding.ASCII.GetString(buf2)
                    End If
                End If
            Next
            ' Equals the number of enabled channels of the three known types.
            Return (_scanList.Count)
        End Function

        ''' <summary>
        ''' Store a string to flash #without terminator..
        ''' Some CR's may be required to jam up the pipline depending on the string and 
        ''' the offset passed.
        ''' </summary>
        ''' <param name="offset"></param>
        ''' <param name="data"></param>
        ''' <returns></returns>
        Private Function StoreToFlash(Data As String, offset As Integer) As Integer
            ' Any runtime error in the commands below jumps to L0, so failures return -1 instead
            ' of throwing.
            On Error GoTo L0

            Dim h() As Byte = System.Text.Encoding.ASCII.GetBytes(Data)
            ' The offset is split into a 512-byte sector base and a position inside it: 1030 gives
            ' sector 1024 and start position 6, and 1024 gives position 0.
            Dim r As Integer = offset Mod 512
            Dim sectorAddress As Integer = offset - r 'base address for command

            ' The flash writes happen in three steps: open the sector, write each byte, close with
            ' -1 -1.
            Dim command As String = "ewrite -1 " & sectorAddress.ToString & Chr(13) 'open sector

            Dim buf() As Byte = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(buf, 0, buf.GetUpperBound(0) + 1)
            Thread.Sleep(100)

            ' One command per byte, with Str adding a leading space, so byte 84 at position 6
            ' sends "ewrite 6 84". Encoding.ASCII writes "?" for characters outside ASCII.
            For k As Integer = 0 To Len(Data) - 1
                command = "ewrite" & Str(k + r) & " " & h(k).ToString & Chr(13)
                buf = System.Text.Encoding.ASCII.GetBytes(command) 'no terminator here
                _Connection.Write(buf, 0, buf.GetUpperBound(0) + 1)
                ' The 100 ms after each byte paces the device, so sixteen bytes take at least 1.6
                ' seconds.
                Thread.Sleep(100)
            Next

            command = "ewrite -1 -1" & Chr(13) 'close sector
            buf = System.Text.Encoding.ASCII.GetBytes(command)
            _Connection.Write(buf, 0, buf.GetUpperBound(0) + 1)

            ' 0 only means every write was issued; no reply from the device is read.
            Return (0)

L0:
            Return (-1)
        End Function
#End Region

    End Class
End Namespace
