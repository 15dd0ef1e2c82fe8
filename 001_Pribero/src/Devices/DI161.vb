' Talks to the device over an IConnectionIO using short ASCII commands, each prefixed by a NUL
' character, and turns the binary stream that follows into an interleaved sample ring plus one
' ring per channel. Most command exchanges follow one pattern: drain stale input, write the
' command, poll Available until a byte count arrives or COMMAND_TIMEOUT passes, then read and
' usually drop the reply. Connect fetches the serial text. Start then resets the rings, picks
' clock dividers, reads calibration constants, sends the scan list, channel count and dividers,
' sizes _DataBuffer, and waits for the start echo before setting _acquiring. From then on each
' NewData from the connection runs ProcessBinaryData, which advances _headIndex and the wrap
' counts under a lock on Me that NumberOfScansAvailable also takes, until Stop clears the flags.
Imports Pribero.Channels
Imports Pribero.Connections
Imports System.Threading
Imports System.Math
Imports System.Text

Namespace Devices

    ''' <summary>
    ''' Driver for the DI-161. Start configures the device and begins streaming, and OnNewData
    ''' decodes frames of two-byte samples into _DataBuffer and the per-channel buffers, raising
    ''' NewData and Gap. It is a DI710 underneath: its channels are the DI-710's channel classes, and
    ''' the clock, rate and channel-count fields they read are the DI-710's, which this code writes.
    ''' </summary>
    Public Class DI161
        Inherits DI710
        Implements IDevice

        Friend Const ModelName As String = "DI-161"

        ''' <summary>
        ''' Set through Connection, which also routes this object's NewData event to OnNewData;
        ''' every command and all streamed sample bytes pass through it.
        ''' </summary>
        Friend WithEvents _Connection As IConnectionIO = Nothing

        ''' <summary>
        ''' Raised by ProcessBinaryData at most once per batch, and only when the available scan
        ''' count has reached _newDataMinimum.
        ''' </summary>
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        ''' <summary>
        ''' Raised once for each sample whose marker bit is out of place for its position in the
        ''' scan, and also by OnGap.
        ''' </summary>
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        'scan list
        Private _scanList As List(Of IChannel)
        ' state
        Private _Running As Boolean
        ''' <summary>
        ''' Set True only after Start sees the start echo, and cleared by Stop. While it is True,
        ''' OnNewData decodes incoming bytes and ChannelsEnabled no longer overwrites
        ''' _channelsEnabled.
        ''' </summary>
        Private _acquiring As Boolean
        ''' <summary>
        ''' Scan count that _availableScans must reach before ProcessBinaryData raises NewData. At
        ''' 0, every batch containing at least one full frame raises it.
        ''' </summary>
        Private _newDataMinimum As Integer
        ' data array and related vars
        Friend _headIndex As Integer = 0
        ''' <summary>
        ''' Interleaved ring of decoded samples. Start sizes it to _channelsEnabled *
        ''' DEFAULT_DATA_BUFFER_SIZE, so it wraps on a frame boundary and headIndex Mod
        ''' _channelsEnabled gives a sample's slot within its scan. _headIndex is the next write
        ''' position in it.
        ''' </summary>
        Private _DataBuffer() As Int16
        ''' <summary>
        ''' Counts how many times the write position has wrapped back to 0. It is copied into every
        ''' channel on each wrap and compared with _previousWrapCount by CalculateAvailableScans.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' Reset to 0 by Start. CalculateAvailableScans uses the distance from it up to
        ''' _currentWrapCount to decide how many laps the writer is ahead of _interleavedTailIndex.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        Private _asciData As String = ""
        ''' <summary>
        ''' Holds the last result of CalculateAvailableScans. ProcessBinaryData stores it and passes
        ''' it on as NewDataEventArgs.Scans.
        ''' </summary>
        Private _availableScans As Integer = 0
        ''' <summary>
        ''' Four scale factors, indexed by a channel's _GainIndex and multiplied into each analog
        ''' sample. The 32768 defaults hold until GetCalConstants replaces them with reply value /
        ''' 32768, so a gain index outside 0 to 3 throws during decoding.
        ''' </summary>
        Private _CalConstant(3) As Double

        ''' <summary>
        ''' Holds the same channel objects the DI710 base built, in base order. ProcessBinaryData
        ''' indexes this list by channel Number, so each channel's Number must equal its position
        ''' here.
        ''' </summary>
        Private _Channels As List(Of IChannel)

        ''' <summary>
        ''' Typed references to _Channels(0) through (16). They let ProcessBinaryData copy the wrap
        ''' count into all seventeen channels without casting.
        ''' </summary>
        Private ch0 As DI710AnalogVoltageIn
        Private ch1 As DI710AnalogVoltageIn
        Private ch2 As DI710AnalogVoltageIn
        Private ch3 As DI710AnalogVoltageIn
        Private ch4 As DI710AnalogVoltageIn
        Private ch5 As DI710AnalogVoltageIn
        Private ch6 As DI710AnalogVoltageIn
        Private ch7 As DI710AnalogVoltageIn
        Private ch8 As DI710AnalogVoltageIn
        Private ch9 As DI710AnalogVoltageIn
        Private ch10 As DI710AnalogVoltageIn
        Private ch11 As DI710AnalogVoltageIn
        Private ch12 As DI710AnalogVoltageIn
        Private ch13 As DI710AnalogVoltageIn
        Private ch14 As DI710AnalogVoltageIn
        Private ch15 As DI710AnalogVoltageIn
        Private ch16 As DI710Digital

        Friend Lockobject As New Object

        Private _Description As String
        ''' <summary>
        ''' Cached by Connect from GetSerialNumber. If it is still empty, SerialNumber fills it from
        ''' a TCP connection's IPAddress.
        ''' </summary>
        Private _serialNumber As String


        ''' <summary>
        ''' Seeds defaults that Start later overwrites: DeriveSampleRate recomputes _ClockDivider
        ''' and _SampleRate, and GetCalConstants recomputes _CalConstant. Any exception is shown in
        ''' a message box and swallowed, which leaves the object only partly set up.
        ''' </summary>
        Public Sub New()

            Try

                _scanList = New List(Of IChannel)
                ' _BaseClockFrequency is the numerator of every rate that DeriveClockDividers and
                ' DeriveSampleRate compute.
                _BaseClockFrequency = 14400

                ' state
                _acquiring = False
                _Running = False
                _newDataMinimum = 0


                _ClockDivider = New List(Of Double) 'I need this in constructor to avoid collection value not set yet.
                _ClockDivider.Add(0) 'default to Digital output 
                _ClockDivider.Add(0) 'default to Digital output 

                ' channels
                _Channels = New List(Of IChannel)
                ' The DI710 constructor has made channels 0 to 15 (analog) and 16 (digital) for
                ' this device.
                _Channels.AddRange(MyBase.Channels)
                ' Each element is narrowed to the field's class at run time, which only compiles
                ' with Option Strict off. A base channel of another class throws
                ' InvalidCastException, and the Catch reports it.
                ch0 = _Channels(0) : ch1 = _Channels(1) : ch2 = _Channels(2) : ch3 = _Channels(3)
                ch4 = _Channels(4) : ch5 = _Channels(5) : ch6 = _Channels(6) : ch7 = _Channels(7)
                ch8 = _Channels(8) : ch9 = _Channels(9) : ch10 = _Channels(10) : ch11 = _Channels(11)
                ch12 = _Channels(12) : ch13 = _Channels(13) : ch14 = _Channels(14) : ch15 = _Channels(15)
                ch16 = _Channels(16)

                'set default scale to 1 since initial reading gives the calibration constant.
                _CalConstant(0) = 32768
                _CalConstant(1) = 32768
                _CalConstant(2) = 32768
                _CalConstant(3) = 32768

                'added in 1.1
                _SampleRate = 100
                _Description = ""

                _Running = False
                _acquiring = False
                _availableScans = 0
                _newDataMinimum = 0

                ' This second block replaces the _ClockDivider list built above with the defaults
                ' P = 144 and S = 0. DeriveSampleRate in Start replaces both values before
                ' anything is sent to the device.
                _BaseClockFrequency = 14400.0#
                'declare as a new list
                _ClockDivider = New List(Of Double)
                _ClockDivider.Add(144.0#) 'default to Digital output 
                _ClockDivider.Add(0.0#) 'default to Digital output 
                _serialNumber = ""

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Recomputes the count instead of reading _availableScans. It takes the same lock on Me
        ''' that ProcessBinaryData holds while writing, so it never reads the indices in the middle
        ''' of a batch.
        ''' </summary>
        Public ReadOnly Property NumberOfScansAvailable As Integer
            Get
                SyncLock Me
                    NumberOfScansAvailable = CalculateAvailableScans()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Channel types are fixed to the DI710 classes the base built, so every request returns
        ''' False and changes nothing.
        ''' </summary>
        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean Implements IDevice.ChangeChannelType
            Return False
        End Function

        ''' <summary>
        ''' Returns a new list on each call, so callers cannot add or remove the driver's channels.
        ''' The channel objects inside it are still the live ones this driver writes samples into.
        ''' </summary>
        Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                Return New List(Of IChannel)(_Channels)

            End Get
        End Property

        ''' <summary>
        ''' Falls back to the connection's IPAddress when Connect has not stored a serial. A
        ''' connection that is not a TCPConnection fails the DirectCast, and that exception is
        ''' rethrown.
        ''' </summary>
        Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
            Get
                Try
                    If _serialNumber = "" Then
                        _serialNumber = DirectCast(_Connection, TCPConnection).IPAddress
                    End If
                    Return _serialNumber

                Catch ex As Exception
                    Throw ex
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Setting this wires the connection's NewData event to OnNewData, so the connection's data
        ''' callbacks drive ProcessBinaryData whenever _acquiring is set. The value is narrowed to
        ''' IConnectionIO on assignment.
        ''' </summary>
        Public Property Connection() As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As IConnection)
                _Connection = value
                AddHandler _Connection.NewData, AddressOf OnNewData
            End Set
        End Property

        ''' <summary>
        ''' Pulls scans samples from each enabled channel, in _Channels order, into one queue per
        ''' channel. It then writes them out scan by scan from offset, so for channels A and B with
        ''' scans = 3 the output is A0 B0 A1 B1 A2 B2. The buffer needs offset + scans *
        ''' _channelsEnabled elements. It returns scans, because the For variable ends one past its
        ''' bound. Any exception, such as a short buffer or a T that SetValue cannot store a Short
        ''' into, gives -1.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
            Try

                Dim numberOfScansToUnload As Integer
                Dim channel As IIn
                Dim index As Integer

                numberOfScansToUnload = scans
                Dim availableSamples As Integer = 0
                Dim currentPosition As Integer = offset
                Dim iloop As Integer = 0
                Dim shortBufferList As New List(Of Queue(Of Short))
                For Each channel In Channels
                    If channel.Enabled Then
                        ' Polls Available with no sleep and no time limit, so the call blocks the
                        ' caller until the polled count reaches scans.
                        Do Until availableSamples >= scans
                            availableSamples = channel.Available
                        Loop
                        ' Dim shortBuffer(scans) creates scans + 1 elements. The queue is built
                        ' from all of them, but only the first scans are dequeued below.
                        Dim shortBuffer(scans) As Short
                        channel.GetData(shortBuffer, 0, scans)
                        Dim q As New Queue(Of Short)(shortBuffer)

                        shortBufferList.Add(q)
                    End If
                Next

                For index = 0 To scans - 1
                    ' Expects shortBufferList to hold _channelsEnabled queues, one per enabled
                    ' channel. If the two counts differ, the indexing throws and the method
                    ' returns -1.
                    For iloop = 0 To _channelsEnabled - 1
                        buffer.SetValue(shortBufferList(iloop).Dequeue, currentPosition)
                        currentPosition += 1

                    Next
                Next

                Return index

            Catch ex As Exception
                Return -1
            End Try

        End Function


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

        ''' <summary>
        ''' Returns a copy of the two dividers, P at index 0 and S at index 1, as last chosen by
        ''' DeriveClockDividers. Changing the copy does not reach the device.
        ''' </summary>
        Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
            Get
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

        ''' <summary>
        ''' ProcessBinaryData reads this after each batch, so a change made while acquiring takes
        ''' effect on the next batch.
        ''' </summary>
        Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(ByVal newMinimum As Integer)
                _newDataMinimum = newMinimum
            End Set
        End Property

        ' ChannelsEnabled property
        Public ReadOnly Property ChannelsEnabled() As Integer
            Get
                ' Reading this property recomputes _channelsEnabled, the frame width that
                ' ProcessBinaryData and CalculateAvailableScans use, and overwrites it only while
                ' not acquiring. Indices 0 to 16 are read, so fewer channels throw and extra ones
                ' are not counted.
                Dim enabled As Integer = 0
                For index As Integer = 0 To 16
                    If Channels.Item(index).Enabled Then
                        enabled = enabled + 1
                    End If
                Next

                If Not _acquiring Then _channelsEnabled = enabled
                Return enabled

            End Get
        End Property


        ' Connect method
        Public Function Connect() As StartResultCode
            ' Asks for the serial text only if the connection reports itself connected. Any
            ' exception, including a reply too short for GetSerialNumber to decode, becomes
            ' GeneralFailure even though the connection may stay open.
            Try
                _Connection.Connect()
                If _Connection.IsConnected Then
                    _serialNumber = GetSerialNumber()
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        ' Disconnect method
        Public Function DisConnect() As StartResultCode
            ' Sends nothing to the device first; acquisition state is left to Stop. It succeeds
            ' only when the connection reports disconnected afterwards.
            Try
                _Connection.Disconnect()
                If _Connection.IsConnected = False Then
                    Return StartResultCode.Success
                Else
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        ' Start method
        Public Function Start() As StartResultCode Implements IDevice.Start
            ' Order matters here. The channel count must be known before DeriveSampleRate picks
            ' dividers, and SetCounterOnDevice sends those dividers after calibration and the scan
            ' list. _DataBuffer is sized from the count that SetUpScanList returns. A negative
            ' code from any step, or a missing echo, returns GeneralFailure with _acquiring still
            ' False, so OnNewData keeps ignoring incoming bytes.
            Dim handshakeComplete As Boolean = False
            Dim returnCode As Integer
            Try


                ' initialize the state
                Dim readCount As Integer
                Dim writeCount As Integer
                Dim writeString As String
                Dim returnString As String
                ' Rewinds the interleaved ring so that a restart does not report scans left over
                ' from the previous run.
                _headIndex = 0
                _interleavedTailIndex = 0
                _availableScans = 0
                _currentWrapCount = 0
                _previousWrapCount = 0
                _asciData = ""

                ' Clears _scanList and every channel's ring indices, so each channel's Available
                ' starts at 0.
                ResetChannels()
                ' DeriveSampleRate divides by this count, so it is stored before the dividers are
                ' derived.
                _channelsEnabled = ChannelsEnabled
                ' Rounds the requested _SampleRate to one the dividers can produce and overwrites
                ' _SampleRate with it. The return value is not checked.
                DeriveSampleRate(_SampleRate)

                ' Start connects on its own if Connect was not called, but in that case the serial
                ' text is never fetched.
                If _Connection.IsConnected = False Then
                    _Connection.Connect()
                End If
                ' Input left over from earlier is read and dropped, so the first calibration reply
                ' is read from a fresh stream.
                If _Connection.Available > 0 Then
                    readCount = _Connection.Available
                    Dim discardedBytes(readCount - 1) As Byte
                    writeCount = _Connection.Read(discardedBytes, 0, readCount)
                    writeString = Text.Encoding.ASCII.GetString(discardedBytes)

                End If

                ' Run the initial setup
                returnCode = GetCalConstants()
                If returnCode < 0 Then
                    Return StartResultCode.GeneralFailure
                End If


                'Get/save the number of channels you need
                returnCode = SetUpScanList()

                ' A non-negative result is the number of channels placed in the scan list. It
                ' becomes the frame width that ProcessBinaryData and CalculateAvailableScans use.
                If returnCode >= 0 Then
                    _channelsEnabled = returnCode
                Else
                    Return StartResultCode.GeneralFailure
                End If


                ' Sends the _ClockDivider values just chosen by DeriveSampleRate.
                returnCode = SetCounterOnDevice(_SampleRate)

                If returnCode < 0 Then
                    Return StartResultCode.GeneralFailure
                End If

                ' Allocate data table
                returnCode = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
                ' One lap of the ring holds DEFAULT_DATA_BUFFER_SIZE whole scans, so 3 channels
                ' give 3 * DEFAULT_DATA_BUFFER_SIZE samples. A count of 0 gives an empty array.
                ReDim _DataBuffer(returnCode - 1)

                Thread.Sleep(100)
                _headIndex = 0
                _interleavedTailIndex = 0
                _currentWrapCount = 0
                _availableScans = 0


                '**************** Start to send data
                writeString = Chr(0) & "S1"
                ' The command goes out with a leading NUL, but the echo matched below is only
                ' "S1".
                _Connection.Write(System.Text.Encoding.ASCII.GetBytes(writeString), 0, Len(writeString))

                writeString = "S1"

                ' A one-byte buffer, so each pass of the wait loop reads and checks exactly one
                ' character.
                Dim byteBuffer(0) As Byte
                returnString = ""

                Dim timer As New Stopwatch
                timer.Start()

                ' The loop exits when "S1" is matched, or after 10 s without it, when the start has
                ' failed. Bytes are taken one at a time, and the collected text is cleared whenever
                ' it stops being a prefix of "S1", so anything arriving before the echo is skipped.
                While handshakeComplete = False And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                    Thread.Sleep(5)
                    If _Connection.Available > 0 Then

                        readCount = _Connection.Read(byteBuffer, 0, 1)

                        returnString += Text.Encoding.ASCII.GetString(byteBuffer)

                        'The string build match the writeString, end loop then
                        If returnString = writeString Then handshakeComplete = True

                        'The string builder string does not  match this write string, reset the string builder
                        For i As Integer = 0 To Len(returnString) - 1
                            If returnString.Substring(0) <> writeString.Substring(0, Len(returnString)) Then
                                returnString = ""
                            End If
                        Next
                    End If
                End While
                If Not handshakeComplete Then Return StartResultCode.GeneralFailure

                ' _acquiring is set last so that OnNewData starts decoding only once the device
                ' has confirmed. Bytes that follow the echo stay in the connection for the first
                ' batch.
                _acquiring = True

                _Running = True

                Return StartResultCode.Success

            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        ' Stop method
        Public Sub [Stop]() Implements IDevice.Stop
            ' Sends NUL + "T0", waits 100 ms and drains whatever has arrived, including stream
            ' data. It then clears both flags so later NewData callbacks are ignored. _DataBuffer
            ' and the channel rings keep their contents until the next Start.
            Dim command As String = Char.MinValue & "T0"

            If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then
                _Connection.Write(Encoding.ASCII.GetBytes(command), 0, Len(command))
                Thread.Sleep(100)
                If _Connection.Available > 0 Then
                    Dim byteBuffer As Byte()
                    Dim readCount As Integer = _Connection.Available
                    ReDim byteBuffer(readCount)
                    _Connection.Read(byteBuffer, 0, readCount)
                End If
            Else
                Throw New NotImplementedException
            End If


            _acquiring = False
            _Running = False
        End Sub

        ''' <summary>
        ''' Handler for the connection's NewData. Bytes that arrive while _acquiring is False are
        ''' not read here and stay in the connection.
        ''' </summary>
        Protected Overridable Sub OnNewData(sender As Object, e As System.EventArgs)

            If _acquiring Then
                ProcessBinaryData()

            End If

        End Sub

        ''' <summary>
        ''' Raises Gap with this driver as the sender, passing e through unchanged.
        ''' </summary>
        Protected Overridable Sub OnGap(sender As Object, e As EventArgs)

            RaiseEvent Gap(Me, e)

        End Sub

        ' ResetChannels methods
        Private Function ResetChannels() As Integer
            ' reset channel sequence
            ' reset channel members

            Try

                _scanList.Clear()

                ' Each analog or digital channel gets its ring head, tail, wrap counts and
                ' Available set to 0. Channels of any other class are left as they are.
                For Each channel As IChannel In _Channels


                    If TypeOf (channel) Is DI710AnalogVoltageIn Then
                        DirectCast(channel, DI710AnalogVoltageIn)._HeadIndex = 0
                        DirectCast(channel, DI710AnalogVoltageIn)._TailIndex = 0
                        DirectCast(channel, DI710AnalogVoltageIn)._CurrentWrapCount = 0
                        DirectCast(channel, DI710AnalogVoltageIn)._PreviousWrapCount = 0
                        DirectCast(channel, DI710AnalogVoltageIn)._Available = 0

                    ElseIf TypeOf (channel) Is DI710Digital Then
                        DirectCast(channel, DI710Digital)._HeadIndex = 0
                        DirectCast(channel, DI710Digital)._TailIndex = 0
                        DirectCast(channel, DI710Digital)._CurrentWrapCount = 0
                        DirectCast(channel, DI710Digital)._PreviousWrapCount = 0
                        DirectCast(channel, DI710Digital)._Available = 0
                    End If

                Next


                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Serial-port form of GetSerialNumber that also sets _PGHFlag, which makes
        ''' DeriveClockDividers search from P = 0. The reply must hold "N0", eight serial characters
        ''' and two flag characters. For "N0ABCDEFGH00" it returns "ABCDEFGH" and clears the flag;
        ''' any flag other than "00" sets it. Fewer than 12 characters, or a failed Substring,
        ''' returns an empty string.
        ''' </summary>
        Private Function GetSerialNumberOverUsb() As String
            Dim returnString As String
            Dim signature As String

            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(Char.MinValue & "N0")
            Dim timer As New Stopwatch
            timer.Start()

            ' Waits with no time limit until 6 bytes are buffered in the serial port.
            Do Until DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead >= 6

                Thread.Sleep(10)
            Loop

            timer.Stop()

            returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()


            If Len(returnString) >= 12 Then
                Try
                    ' find the ASCII signature
                    Dim signatureIndex As Integer = returnString.IndexOf("N0")
                    signature = returnString.Substring(signatureIndex + 10, 2)
                    If signature = "00" Then
                        _PGHFlag = False
                    Else
                        _PGHFlag = True
                    End If

                    returnString = returnString.Substring(signatureIndex + 2, 8)
                Catch ex As Exception
                    returnString = ""
                End Try
            Else
                returnString = ""
            End If

            Return returnString

        End Function
        ''' <summary>
        ''' Drains stale input, sends NUL + "N0", and waits up to COMMAND_TIMEOUT for 12 bytes. It
        ''' then reads everything buffered and returns the 8 bytes after the first "N0" as ASCII.
        ''' Unlike GetSerialNumberOverUsb, it leaves _PGHFlag unchanged. If fewer than 8 bytes
        ''' follow the signature, GetBytesAfterSignature returns Nothing and GetString throws; the
        ''' exception is rethrown to Connect.
        ''' </summary>
        Private Function GetSerialNumber() As String

            Dim readCount As Integer

            Try

                readCount = _Connection.Available()
                If readCount > 0 Then
                    Dim discardedBytes(readCount - 1) As Byte
                    _Connection.Read(discardedBytes, 0, readCount)
                End If

                Dim writeString As String = Char.MinValue & "N0"
                Dim writeBuffer() As Byte = Encoding.ASCII.GetBytes(writeString)
                _Connection.Write(writeBuffer, 0, Len(writeString))
                Dim timer As New Stopwatch
                timer.Start()

                ' This waits up to 10 s for 12 bytes to be buffered.
                Do Until _Connection.Available >= 12 Or timer.ElapsedMilliseconds >= COMMAND_TIMEOUT

                    Thread.Sleep(10)
                Loop
                timer.Stop()

                ' Get all available bytes
                readCount = _Connection.Available()
                ' With nothing buffered after the timeout, this creates an empty array, and the
                ' decoding below then fails as described above.
                Dim readBuffer(readCount - 1) As Byte
                _Connection.Read(readBuffer, 0, readCount)
                Dim flagBuffer() As Byte = GetBytesAfterSignature(readBuffer, Encoding.ASCII.GetBytes("N0"), 0, 8)
                Dim signature As String = Encoding.ASCII.GetString(flagBuffer)

                Return signature


            Catch ex As Exception
                Throw ex
            End Try


        End Function

        ''' <summary>
        ''' Returns length bytes starting offset bytes past the end of the first complete match of
        ''' signature in inBuffer. For example, inBuffer "xN012345678" with signature "N0", offset 0
        ''' and length 8: the match ends at index 2, so copying starts at 2 + 0 + 1 = 3 and yields
        ''' "12345678". It returns Nothing when fewer than length bytes remain past that point, or
        ''' on any exception.
        ''' </summary>
        Private Shared Function GetBytesAfterSignature(ByVal inBuffer() As Byte, ByVal signature() As Byte, ByVal offset As Integer, ByVal length As Integer) As Byte()
            Try

                Dim index As Integer = 0

                Dim sigTemp As Byte = signature(0)
                Dim signatureMatching As Boolean = False
                Dim outBytes(length - 1) As Byte

                ' find the signature
                For i As Integer = 0 To inBuffer.Count - 1

                    ' index counts matched signature bytes. Once it reaches the signature length,
                    ' it is replaced by the position of the last matched byte.
                    If sigTemp = inBuffer(i) Then
                        signatureMatching = True
                        index = index + 1

                        If index = signature.Length Then
                            index = i
                            Exit For
                        Else
                            sigTemp = signature(index)

                        End If

                    Else

                        If signatureMatching = True Then
                            signatureMatching = False
                            sigTemp = signature(0)

                        End If

                    End If

                Next

                index = index + offset + 1

                If inBuffer.Count >= index + length Then
                    Buffer.BlockCopy(inBuffer, index, outBytes, 0, length)
                Else
                    outBytes = Nothing
                End If

                Return outBytes
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double

            ' Returns the achieved rate, or -1 when that rate is not positive or anything throws.
            ' When DeriveClockDividers returns -1 (a negative rate or no enabled channels), the
            ' dividers already in _ClockDivider feed the formula.
            Try
                ' derive what the device will actually generate. The width of the pulse created
                ' by the time-base is divided by number of channels to arrive at the scan rate.
                DeriveClockDividers(_DesiredSampleRate)
                ' This is the achieved scan rate: base / ((P + 1) * (channels + _StorageEnabled +
                ' S)). Example: 2 channels, P = 15 and S = 7 give 14400 / (16 * 9) = 100. The field
                ' is overwritten with this value, using _channelsEnabled as it stands when called.
                _SampleRate = _BaseClockFrequency / ((_ClockDivider(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider(1)))
                If _SampleRate > 0 Then


                    Return _SampleRate
                Else

                    Return -1

                End If
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Sends two commands in turn: the reply to the first is read and dropped, and the reply to
        ''' the second carries the constants. Returns 0 when all four parse. Returns -1 when the
        ''' reply is under 29 characters or a token fails to parse; entries not yet set then keep
        ''' their earlier values.
        ''' </summary>
        Private Function GetCalConstants() As Integer

            ' get properties
            Dim returnString As String
            Dim numberOfBytesAvailable As Integer = _Connection.Available


            If numberOfBytesAvailable > 0 Then
                Dim buffer(numberOfBytesAvailable - 1) As Byte
                _Connection.Read(buffer, 0, numberOfBytesAvailable)
            End If

            ' GetCalConstants
            returnString = Char.MinValue & "E06A4"
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))


            ' wait for response or timeout
            Dim timer As New Stopwatch
            timer.Start()

            ' Waits for at least 5 bytes or COMMAND_TIMEOUT, whichever comes first. Whatever has
            ' arrived by then is read and dropped.
            While _Connection.Available < 5 And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            timer.Stop()

            'GetCalConstants we don't need to do anything with the values
            numberOfBytesAvailable = _Connection.Available
            If numberOfBytesAvailable >= 0 Then
                Dim discardedBytes(numberOfBytesAvailable - 1) As Byte
                _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
            End If

            'Save the calibration constants here!
            returnString = Char.MinValue & "Y0008"
            ' This reply is parsed. The wait below is for 29 bytes, the same length checked after
            ' reading.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))

            timer.Start()
            While (_Connection.Available < 29) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            timer.Stop()


            numberOfBytesAvailable = _Connection.Available
            If numberOfBytesAvailable >= 0 Then

                Dim discardedBytes(numberOfBytesAvailable - 1) As Byte

                _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
                returnString = Text.Encoding.ASCII.GetString(discardedBytes)

            Else
                returnString = ""
            End If
            If Len(returnString) >= 29 Then

                '//Y0008 00 08 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 67 28 BF 30
                Try

                    Dim signatureIndex As Integer = returnString.IndexOf("Y0008")
                    Dim hexconstantString As String
                    ' Skips "Y0008" and one separator, then takes 23 characters: eight two-digit
                    ' hex tokens separated by single spaces (8 * 2 + 7 = 23).
                    Dim constantString As String = returnString.Substring(signatureIndex + 6, 23)
                    Dim constantArray = Split(constantString, " ")

                    ' Each constant takes two tokens, with the second as the high byte, read as a
                    ' 16-bit value and divided by 32768. Tokens "00 40" give &H4000 = 16384, a
                    ' constant of 0.5.
                    hexconstantString = "&H" + constantArray(1) + constantArray(0)
                    _CalConstant(0) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(3) + constantArray(2)
                    _CalConstant(1) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(5) + constantArray(4)
                    _CalConstant(2) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(7) + constantArray(6)
                    _CalConstant(3) = CInt(hexconstantString) / 32768.0#

                Catch ex As Exception
                    Return -1
                End Try

            Else
                Return -1

            End If


            Return 0

        End Function

        ''' <summary>
        ''' Sends the same command pair as GetCalConstants and parses the same reply layout. It
        ''' talks directly to the UsbConnection's serial port, clearing input with DiscardInBuffer
        ''' and reading with ReadExisting. Any other connection class throws InvalidCastException at
        ''' the first cast, which is outside the Try.
        ''' </summary>
        Private Function GetCalConstantsOld() As Integer

            Dim returnString As String


            ' GetCalConstants
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(Char.MinValue & "E06A4")

            ' wait for response or timeout
            Dim timer As New Stopwatch
            timer.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            timer.Stop()

            'GetCalConstants we don't need to do anything with the values
            returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

            'Save the calibration constants here!
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(Char.MinValue & "Y0008")

            timer.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 29) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            timer.Stop()
            returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

            If Len(returnString) >= 29 Then

                '//Y0008 00 08 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 67 28 BF 30
                Try

                    Dim signatureIndex As Integer = returnString.IndexOf("Y0008")
                    Dim hexconstantString As String
                    Dim constantString As String = returnString.Substring(signatureIndex + 6, 23)
                    Dim constantArray = Split(constantString, " ")

                    hexconstantString = "&H" + constantArray(1) + constantArray(0)
                    _CalConstant(0) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(3) + constantArray(2)
                    _CalConstant(1) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(5) + constantArray(4)
                    _CalConstant(2) = CInt(hexconstantString) / 32768.0#

                    hexconstantString = "&H" + constantArray(7) + constantArray(6)
                    _CalConstant(2) = CInt(hexconstantString) / 32768.0#

                Catch ex As Exception
                    Return -1
                End Try

            Else
                Return -1

            End If


            Return 0

        End Function

        ''' <summary>
        ''' Builds the scan list command from every enabled channel in _Channels order, sends it,
        ''' then sends the channel count. Returns how many channels it put in _scanList.
        ''' ProcessBinaryData maps sample k of each scan to _scanList(k), so this order is the order
        ''' in which samples are decoded.
        ''' </summary>
        Private Function SetUpScanList() As Integer
            Try
                Dim scanListElement As String = ""

                _scanList.Clear()


                Dim scanListString As String = Char.MinValue + "L00"
                ' Each element is four hex digits from GetScanlistElement. For two channels with
                ' elements "E001" and "F203", the string is a NUL, then "L00E001F203", then a
                ' closing NUL: 13 characters.
                For Each channel As IChannel In _Channels
                    If channel.Enabled Then
                        _scanList.Add(channel)

                        scanListElement = GetScanlistElement(channel)
                        ' An empty element, from a channel of another class, adds nothing to the
                        ' command, but the channel is still counted in _scanList.
                        If scanListElement.Length > 0 Then
                            If scanListElement = "-1" Then Return -1
                            scanListString = scanListString + scanListElement
                        End If

                    End If
                Next

                scanListString += Chr(0)

                Dim numberOfBytesAvailable As Integer = _Connection.Available
                If numberOfBytesAvailable > 0 Then
                    Dim buffer(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(buffer, 0, numberOfBytesAvailable)
                End If
                Dim writeString As String = Char.MinValue & scanListString
                _Connection.Write(Text.Encoding.ASCII.GetBytes(writeString), 0, Len(writeString))
                Dim timer As New Stopwatch
                timer.Start()

                ' Waits for two bytes fewer than the string's length (11 in the example above) or
                ' COMMAND_TIMEOUT. The reply is then read and dropped.
                While (_Connection.Available < _
                      Enumerable.Count(scanListString) - 2) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                numberOfBytesAvailable = _Connection.Available
                If numberOfBytesAvailable >= 0 Then
                    Dim discardedBytes(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
                End If

                ' The count is sent as two hex digits after "C", so 2 channels send "C02" and 17
                ' send "C11". This is the count Start read from ChannelsEnabled before calling
                ' this method.
                writeString = Char.MinValue & "C" + _channelsEnabled.ToString("X2")
                _Connection.Write(Text.Encoding.ASCII.GetBytes(writeString), 0, Len(writeString))
                timer.Restart()
                While (_Connection.Available < 3) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                numberOfBytesAvailable = _Connection.Available
                If numberOfBytesAvailable >= 0 Then
                    Dim discardedBytes(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
                End If

                ' Start stores this count in _channelsEnabled, which becomes the frame width for
                ' decoding and the ring size factor.
                Return _scanList.Count

            Catch ex As Exception
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Sends the same sequence as SetUpScanList through the UsbConnection's serial port, using
        ''' DiscardInBuffer and ReadExisting instead of Available-sized reads. Each reply is read
        ''' and dropped.
        ''' </summary>
        Private Function SetUpScanListOld() As Integer
            Try
                Dim scanListElement As String = ""

                _scanList.Clear()


                Dim scanListString As String = Char.MinValue + "L00"

                For Each channel As IChannel In _Channels
                    If channel.Enabled Then
                        _scanList.Add(channel)
                        scanListElement = GetScanlistElement(channel)
                        If scanListElement.Length > 0 Then
                            If scanListElement = "-1" Then Return -1
                            scanListString = scanListString + scanListElement
                        End If
                    End If
                Next

                scanListString += Chr(0)

                DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(Char.MinValue & scanListString)

                Dim timer As New Stopwatch
                timer.Start()

                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < _
                      Enumerable.Count(scanListString) - 2) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                Dim returnString As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
                returnString = Char.MinValue & "C" & _channelsEnabled.ToString("X2")

                timer.Restart()
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)
                timer.Start()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 3) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                Return _scanList.Count

            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Older divider sequence over the UsbConnection's serial port: five commands, each
        ''' followed by a wait for 5 bytes or COMMAND_TIMEOUT and a read whose text is dropped. S is
        ''' sent twice and P once, each as four hex digits after "W". Returns 0 unless an exception
        ''' occurs.
        ''' </summary>
        Private Function SetCounterOnDeviceOld(ByVal _SampleRate As Double) As Integer

            Try
                Dim timer As New Stopwatch
                Dim returnString As String

                DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

                'this is a dummy to make sure the com port number is correct
                returnString = Char.MinValue & "E05F2"
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Start()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()


                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

                'this is a dummy to make sure the returned characters are correct
                returnString = Char.MinValue & "W" & CInt(_ClockDivider(1)).ToString("X4")
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Start()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                returnString = Char.MinValue & "W" & CInt(_ClockDivider(0)).ToString("X4")
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Start()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                returnString = Char.MinValue & "E0600"
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Restart()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                returnString = Char.MinValue & "W" & CInt(_ClockDivider(1)).ToString("X4")
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Start()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Sends P as two hex digits after "X" and S as four after "M", so P = 15 and S = 7 go out
        ''' as "X0F" and "M0007". Values in the ranges DeriveClockDividers enforces (0 to 255 and 0
        ''' to 32767) fit those widths. Replies are read and dropped without checking, so the result
        ''' is 0 unless an exception occurs.
        ''' </summary>
        Private Function SetCounterOnDevice(ByVal _SampleRate As Double) As Integer

            Try
                Dim timer As Stopwatch
                Dim returnString As String
                Dim numberOfBytesAvailable As Integer = _Connection.Available
                If numberOfBytesAvailable > 0 Then
                    Dim buffer(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(buffer, 0, numberOfBytesAvailable)
                End If

                timer = New Stopwatch

                'this is a dummy to make sure the returned characters are acceptable
                returnString = Char.MinValue & "X" & CInt(_ClockDivider(0)).ToString("X2")
                _Connection.Write(Text.Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))

                timer.Start()
                While (_Connection.Available < 3) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                numberOfBytesAvailable = _Connection.Available
                If numberOfBytesAvailable >= 0 Then
                    Dim discardedBytes(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
                End If

                returnString = Char.MinValue & "M" & CInt(_ClockDivider(1)).ToString("X4")
                _Connection.Write(Text.Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))

                timer.Start()
                While (_Connection.Available < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                numberOfBytesAvailable = _Connection.Available
                If numberOfBytesAvailable >= 0 Then
                    Dim discardedBytes(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(discardedBytes, 0, numberOfBytesAvailable)
                End If

                Return 0

            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' The "X" command and its reply go through the connection's Read and Write, while the "M"
        ''' command and its reply use the UsbConnection's serial port directly. Any other connection
        ''' class makes that second half throw, and the method returns -1.
        ''' </summary>
        Private Function SetCounterOnDeviceOverUsb(ByVal _SampleRate As Double) As Integer

            Try
                Dim timer As Stopwatch
                Dim returnString As String
                Dim numberOfBytesAvailable As Integer = _Connection.Available
                If numberOfBytesAvailable > 0 Then
                    Dim buffer(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(buffer, 0, numberOfBytesAvailable)
                End If

                timer = New Stopwatch

                'this is a dummy to make sure the port number is correct
                returnString = Char.MinValue & "X" & CInt(_ClockDivider(0)).ToString("X2")
                _Connection.Write(System.Text.Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))

                timer.Start()
                While (_Connection.Available < 3) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                numberOfBytesAvailable = _Connection.Available

                If numberOfBytesAvailable >= 0 Then
                    Dim returnBuffer(numberOfBytesAvailable - 1) As Byte
                    _Connection.Read(returnBuffer, 0, numberOfBytesAvailable)
                    returnString = Text.Encoding.ASCII.GetString(returnBuffer)
                Else
                    returnString = ""
                End If

                returnString = Char.MinValue & "M" & CInt(_ClockDivider(1)).ToString("X4")
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(returnString)

                timer.Restart()
                While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (timer.ElapsedMilliseconds < COMMAND_TIMEOUT)
                    Thread.Sleep(10)
                End While
                timer.Stop()

                returnString = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                Return 0

            Catch ex As Exception
                Return -1
            End Try
        End Function

        ' ProcessBinaryData methods
        Private Function ProcessBinaryData() As Integer

            ' Reads only whole frames of 2 * _channelsEnabled bytes and decodes each two-byte
            ' sample into _DataBuffer at the running head and into its channel's ring, then
            ' refreshes _availableScans. Returns the number of samples read, 0 when no full frame
            ' is buffered, and -1 on any exception. On an exception, bytes already read are not
            ' returned to the connection and _headIndex is not advanced, though channel rings keep
            ' the samples written so far.
            Try
                Dim numberOfFrames As Integer
                Dim numberOfScans As Integer
                Dim byteIndex As Integer = 0
                Dim dataIndex As Integer = 0
                Dim headIndex As Integer = _headIndex
                Dim newDataEvent As New NewDataEventArgs
                Dim gapEvent As New GapEventArgs
                Dim channelIndex As Integer = 0
                Dim itemsToMove1 As Integer
                Dim buffer() As Byte
                Dim analog As DI710AnalogVoltageIn
                Dim digital As DI710Digital
                ' With no enabled channel the frame width is 0, and returning here avoids dividing
                ' by it below.
                If _channelsEnabled <= 0 Then
                    Return 0
                End If

                ' Check for new data
                numberOfFrames = _Connection.Available() \ (2 * _channelsEnabled)
                numberOfScans = numberOfFrames * _channelsEnabled
                itemsToMove1 = _DataBuffer.Count - _headIndex

                If numberOfFrames >= 1 Then

                    ' Move data from connection to data table

                    SyncLock Me
                        ' The lock on Me is held for the whole read-and-decode pass, so
                        ' NumberOfScansAvailable waits until the batch is complete.
                        buffer = New Byte(((2 * numberOfScans) - 1)) {}
                        _Connection.Read(buffer, 0, 2 * numberOfScans)
                        ' The index of the first byte of the last sample (22 in the example
                        ' above), so the loop steps through each sample's byte pair.
                        dataIndex = 2 * (numberOfScans - 1)

                        For byteIndex = 0 To dataIndex Step 2
                            ' Bit 0 of each sample's first byte marks its position: it must be 0
                            ' on a scan's first sample and 1 on every other sample. A mismatch
                            ' raises Gap with that sample's ring position, but decoding carries on
                            ' without realigning. Gap handlers run while the lock on Me is held.
                            If (headIndex Mod Me._channelsEnabled) = 0 Then
                                If (buffer(byteIndex) Mod 2) = 1 Then

                                    gapEvent.Position = headIndex
                                    RaiseEvent Gap(Me, gapEvent)
                                End If
                            Else
                                If (buffer(byteIndex) Mod 2) = 0 Then
                                    gapEvent.Position = headIndex
                                    RaiseEvent Gap(Me, gapEvent)
                                End If
                            End If

                            ' The position within the scan selects the _scanList entry, whose
                            ' Number indexes _Channels. With _scanList holding channels 1 and 4,
                            ' samples at even positions go to channel 1 and odd ones to channel 4.
                            channelIndex = Me._scanList((headIndex Mod Me._channelsEnabled)).Number
                            If TypeOf (Me._Channels.Item(channelIndex)) Is DI710AnalogVoltageIn Then
                                analog = DirectCast(_Channels.Item(channelIndex), DI710AnalogVoltageIn)
                                ' The upper seven bits of each byte form a 14-bit value, with the
                                ' second byte as the high part. That value is subtracted from
                                ' 8192, giving -8191 to 8192, and scaled by the constant for the
                                ' channel's gain. For example, bytes &H03 then &H05 give (4 << 6)
                                ' Or 1 = 257, and 8192 - 257 = 7935. Times 0.5 that gives 3967.5,
                                ' which rounds to even as 3968.
                                _DataBuffer(headIndex) = CShort(CSng(CShort(8192 - (((buffer((byteIndex + 1)) And 254) << 6) Or ((buffer(byteIndex) And 254) >> 1)))) * _CalConstant(analog._GainIndex))

                                ' The channel ring index is the scan number within the current
                                ' lap, so it runs from 0 to DEFAULT_DATA_BUFFER_SIZE - 1 and wraps
                                ' when _DataBuffer does.
                                analog._ChannelBuffer(headIndex \ _channelsEnabled) = _DataBuffer(headIndex)
                                Dim writeCh1 As Integer = headIndex \ _channelsEnabled + 1
                                If writeCh1 >= DEFAULT_DATA_BUFFER_SIZE Then
                                    writeCh1 = 0
                                End If

                                ' The channel head moves one past the sample just written,
                                ' wrapping to 0. If it lands on the tail, the tail moves too,
                                ' dropping the oldest unread sample rather than blocking.
                                analog._HeadIndex = writeCh1
                                If analog._TailIndex = analog._HeadIndex Then
                                    analog._TailIndex += 1
                                    If analog._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        analog._TailIndex = 0
                                    End If
                                End If

                                ' increment head
                                headIndex = System.Threading.Interlocked.Increment(headIndex)

                                ' Because the ring length is a multiple of _channelsEnabled, a
                                ' wrap falls right after the last sample of a scan. Each wrap
                                ' increments _currentWrapCount and copies it into all seventeen
                                ' channels, whether enabled or not.
                                If headIndex >= _DataBuffer.Length Then
                                    ' increment wrap count
                                    headIndex = 0
                                    _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)

                                    Me.ch0._CurrentWrapCount = _currentWrapCount
                                    Me.ch1._CurrentWrapCount = _currentWrapCount
                                    Me.ch2._CurrentWrapCount = _currentWrapCount
                                    Me.ch3._CurrentWrapCount = _currentWrapCount
                                    Me.ch4._CurrentWrapCount = _currentWrapCount
                                    Me.ch5._CurrentWrapCount = _currentWrapCount
                                    Me.ch6._CurrentWrapCount = _currentWrapCount
                                    Me.ch7._CurrentWrapCount = _currentWrapCount
                                    Me.ch8._CurrentWrapCount = _currentWrapCount
                                    Me.ch9._CurrentWrapCount = _currentWrapCount
                                    Me.ch10._CurrentWrapCount = _currentWrapCount
                                    Me.ch11._CurrentWrapCount = _currentWrapCount
                                    Me.ch12._CurrentWrapCount = _currentWrapCount
                                    Me.ch13._CurrentWrapCount = _currentWrapCount
                                    Me.ch14._CurrentWrapCount = _currentWrapCount
                                    Me.ch15._CurrentWrapCount = _currentWrapCount
                                    Me.ch16._CurrentWrapCount = _currentWrapCount

                                End If

                            ElseIf TypeOf (Me._Channels.Item(channelIndex)) Is DI710Digital Then
                                digital = DirectCast(_Channels.Item(channelIndex), DI710Digital)

                                ' Digital samples keep the second byte's upper seven bits and take
                                ' bit 7 of the first byte as bit 0, giving 0 to 255 with no
                                ' calibration. Bytes &H80 then &HAB give &HAA Or 1 = &HAB.
                                _DataBuffer(headIndex) = CShort((((buffer((byteIndex + 1)) And 254) Or ((buffer(byteIndex) And 128) >> 7))))

                                digital._ChannelBuffer(headIndex \ _channelsEnabled) = _DataBuffer(headIndex)
                                Dim writeCh1 As Integer = headIndex \ _channelsEnabled + 1
                                If writeCh1 >= DEFAULT_DATA_BUFFER_SIZE Then
                                    writeCh1 = 0
                                End If


                                digital._HeadIndex = writeCh1
                                If digital._TailIndex = digital._HeadIndex Then
                                    digital._TailIndex += 1
                                    If digital._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        digital._TailIndex = 0
                                    End If
                                End If

                                ' increment head
                                headIndex = System.Threading.Interlocked.Increment(headIndex)

                                If headIndex >= _DataBuffer.Length Then
                                    ' increment wrap count
                                    headIndex = 0
                                    _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)

                                    Me.ch0._CurrentWrapCount = _currentWrapCount
                                    Me.ch1._CurrentWrapCount = _currentWrapCount
                                    Me.ch2._CurrentWrapCount = _currentWrapCount
                                    Me.ch3._CurrentWrapCount = _currentWrapCount
                                    Me.ch4._CurrentWrapCount = _currentWrapCount
                                    Me.ch5._CurrentWrapCount = _currentWrapCount
                                    Me.ch6._CurrentWrapCount = _currentWrapCount
                                    Me.ch7._CurrentWrapCount = _currentWrapCount
                                    Me.ch8._CurrentWrapCount = _currentWrapCount
                                    Me.ch9._CurrentWrapCount = _currentWrapCount
                                    Me.ch10._CurrentWrapCount = _currentWrapCount
                                    Me.ch11._CurrentWrapCount = _currentWrapCount
                                    Me.ch12._CurrentWrapCount = _currentWrapCount
                                    Me.ch13._CurrentWrapCount = _currentWrapCount
                                    Me.ch14._CurrentWrapCount = _currentWrapCount
                                    Me.ch15._CurrentWrapCount = _currentWrapCount
                                    Me.ch16._CurrentWrapCount = _currentWrapCount

                                End If
                            Else
                                ' A _Channels entry of any other class throws, which ends the
                                ' batch with -1.
                                Throw New NotSupportedException
                            End If


                        Next
                        _headIndex = headIndex

                        ' increment interleaved tail if it's the same as head
                        If _headIndex = _interleavedTailIndex Then

                            _interleavedTailIndex = _interleavedTailIndex + 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If

                        End If

                    End SyncLock

                    ' at least one channel's worth of data but was read so fire off one or more events
                    ' if the minimum values are met
                    SyncLock Me

                        ' calculate the number of scans available
                        _availableScans = CalculateAvailableScans()
                    End SyncLock

                    ' NewData carries the frame width and scan count. It is raised outside the
                    ' lock, on whichever thread delivered the connection's NewData.
                    If _availableScans >= Me._newDataMinimum Then
                        newDataEvent.ChannelsEnabled = _channelsEnabled
                        newDataEvent.Scans = _availableScans
                        RaiseEvent NewData(Me, newDataEvent)
                    End If

                    Return numberOfScans
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ' CalculateAvailableScans method
        Private Function CalculateAvailableScans() As Integer

            ' Counts whole scans between _interleavedTailIndex and _headIndex, capped at one lap
            ' of DEFAULT_DATA_BUFFER_SIZE scans. The wrap counts choose the case. In the same lap
            ' it gives (head - tail) \ channels, so head 40, tail 10 and 3 channels give 10. Two
            ' or more laps ahead gives a full lap. A previous count above the current one, a
            ' negative channel count or an exception give -1, and 0 channels give 0.
            Try
                Dim returnValue As Integer
                Dim value1 As Integer
                Dim value2 As Integer


                If _channelsEnabled = 0 Then
                    Return 0
                End If

                If _channelsEnabled < 0 Then
                    Return -1
                End If

                Select Case _previousWrapCount

                    ' main body
                    Case _currentWrapCount
                        returnValue = (_headIndex - _interleavedTailIndex) \ _channelsEnabled

                        If returnValue < 0 Then
                            returnValue = 0
                        End If

                        Return returnValue

                    ' This case is tested before Case Is < _currentWrapCount, so a lead of two or
                    ' more laps never reaches the one-lap case.
                    Case Is < (_currentWrapCount - 1)

                        value1 = DEFAULT_DATA_BUFFER_SIZE

                        If value1 < 0 Then
                            value1 = 0
                        End If

                        Return value1

                    Case Is < _currentWrapCount

                        ' producer is even or behind head
                        If _headIndex >= _interleavedTailIndex Then
                            Return DEFAULT_DATA_BUFFER_SIZE
                        Else

                            ' One lap ahead with the head behind the tail: with 2 channels, tail
                            ' 100 and head 40, the writer is 60 samples short of a full lap, so 60
                            ' \ 2 = 30 scans are taken off DEFAULT_DATA_BUFFER_SIZE.
                            value2 = DEFAULT_DATA_BUFFER_SIZE - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)

                            If value2 < 0 Then
                                value2 = 0
                            End If

                            Return value2
                        End If

                        ' something occurred internally
                    Case Else
                        Return -1
                End Select

            Catch ex As Exception
                Return -1
            End Try

        End Function

        ' DeriveClockDividers method
        Private Function DeriveClockDividers(ByVal _SampleRate As Double) As Integer

            ' Searches the primary divider P from 0 or 13 up to 255. For each P it derives S,
            ' computes base / ((channels + _StorageEnabled + S) * (P + 1)), and keeps the pair
            ' with the smallest absolute error, the lowest P winning ties. It stops early on an
            ' exact match. A negative rate or no enabled channel returns -1 and leaves
            ' _ClockDivider unchanged.
            Try

                If (_SampleRate < 0.0#) Or (_channelsEnabled < 1) Then
                    Return -1

                Else
                    ' working variables
                    Dim primaryDivider As Integer = 0
                    Dim storageDivider As Integer = 0
                    Dim minimumStorageDivider As Double = 0.0#
                    ' Starting at the base frequency lets the first candidate with any smaller
                    ' error become the best. If no candidate's error falls below it, both dividers
                    ' are stored as 0.
                    Dim minimumFitness As Double = _BaseClockFrequency
                    Dim fittestStorageDivider As Integer = 0
                    Dim fittestPrimaryDivider As Integer = 0
                    Dim candidateFitness As Double = 0.0#
                    Dim candidateRate As Double = 0.0#

                    ' The P that would reach the rate with S = 0. With _StorageEnabled at 0, 2
                    ' channels at 100 give 14400 / 100 / 2 - 1 = 71, so the search starts at 13.
                    ' At 1000 the value is 6.2, below 13, so the search starts at 0. It also
                    ' starts at 0 whenever _PGHFlag is set.
                    minimumStorageDivider = _BaseClockFrequency / _SampleRate / (_channelsEnabled + _StorageEnabled + storageDivider) - 1

                    If _PGHFlag = True Or minimumStorageDivider < 13 Then
                        For primaryDivider = 0 To 255
                            ' For each P, S is the nearest whole number to (base / rate) / (P + 1)
                            ' - channels. Math.Round rounds halves to even. S is kept within 0 to
                            ' 32767.
                            storageDivider = (Math.Round((_BaseClockFrequency / _SampleRate) / (primaryDivider + 1) - ((_channelsEnabled) + (_StorageEnabled))))
                            ' S is clamped to 0 to 32767 and P never exceeds 255, matching the
                            ' four and two hex digits SetCounterOnDevice formats them into.
                            If storageDivider > 32767 Then
                                storageDivider = 32767
                            ElseIf storageDivider < 0 Then
                                storageDivider = 0
                            End If
                            candidateRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + storageDivider) * (primaryDivider + 1))
                            candidateFitness = Abs(candidateRate - _SampleRate)
                            If candidateFitness < minimumFitness Then
                                minimumFitness = candidateFitness
                                fittestStorageDivider = storageDivider
                                fittestPrimaryDivider = primaryDivider
                            End If
                            If minimumFitness = 0 Then
                                Exit For
                            End If
                        Next primaryDivider
                    Else

                        ' Example with 2 channels at 100 and _StorageEnabled at 0: P = 13 gives S
                        ' = 8 and 102.86, and P = 14 gives S = 8 and 96. P = 15 gives S = 7 and
                        ' exactly 100, so the loop stops with P = 15 and S = 7.
                        For primaryDivider = 13 To 255
                            storageDivider = (Math.Round((_BaseClockFrequency / _SampleRate) / (primaryDivider + 1) - ((_channelsEnabled) + (_StorageEnabled))))
                            If storageDivider > 32767 Then
                                storageDivider = 32767
                            ElseIf storageDivider < 0 Then
                                storageDivider = 0
                            End If
                            candidateRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + storageDivider) * (primaryDivider + 1))
                            candidateFitness = Abs(candidateRate - _SampleRate)
                            If candidateFitness < minimumFitness Then
                                minimumFitness = candidateFitness
                                fittestStorageDivider = storageDivider
                                fittestPrimaryDivider = primaryDivider
                            End If
                            If minimumFitness = 0 Then
                                Exit For
                            End If
                        Next primaryDivider

                    End If
                    _ClockDivider(0) = fittestPrimaryDivider
                    _ClockDivider(1) = fittestStorageDivider

                    Return 0
                End If
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ' GetScanlistElement method
        Private Function GetScanlistElement(ByVal _channel As IChannel) As String

            ' Returns four hex digits with the channel number in the low bits and the gain index
            ' shifted to bit 8. << binds tighter than Or, so differential channel 3 at gain index
            ' 2 gives &HF000 Or &H200 Or 3 = "F203", and single-ended channel 1 at gain 0 gives
            ' "E001". Every digital channel gives "F010". Other channel classes and exceptions
            ' return an empty string.
            Try
                Dim returnValue As Integer = 0
                If TypeOf (_channel) Is DI710AnalogVoltageIn Then

                    Dim channel As DI710AnalogVoltageIn = _channel

                    If channel.InputConfiguration = InputConfiguration.Differential Then
                        returnValue = &HF000 Or channel._GainIndex << 8 Or channel.Number

                    Else
                        returnValue = &HE000 Or channel._GainIndex << 8 Or channel.Number
                    End If

                Else

                    If TypeOf (_channel) Is DI710Digital Then
                        returnValue = &HF010
                    Else
                        'this function returns "" for a non DAQ device
                        Return ""
                    End If

                End If

                Return returnValue.ToString("X4")

            Catch ex As Exception
                Return ""
            End Try

        End Function


    End Class


End Namespace
