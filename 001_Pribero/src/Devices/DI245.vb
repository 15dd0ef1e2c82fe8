' Drives a five-channel acquisition device over a UsbConnection: four analog inputs, each either a
' voltage or a thermocouple input, plus one digital input. Start derives clock settings from the
' requested per-channel rate and sends rate and scan-list text commands. It then sizes one
' interleaved sample buffer, computes per-channel slope and offset, sends a start command and
' waits briefly for its echo. While acquiring, each NewData event from the connection runs
' ProcessBinaryData, which decodes two-byte samples into the interleaved buffer and into each
' channel's own ring, raising Gap on a framing-bit mismatch and NewData once enough scans are
' waiting. Head, tail and wrap counters are shared between that decoder and readers under SyncLock
' Me, and Stop sends a stop command and drains the port.
Imports System.IO.Ports
Imports System.Threading
Imports Pribero.Channels
Imports Pribero.Connections
Namespace Devices
''' <summary>
''' Holds the channel objects, the connection and every buffer index; each channel is constructed
''' with a reference to this device.
''' </summary>
Public Class DI245
    Implements IDevice

    Friend Const ModelName As String = "DI-245"
    ''' <summary>
    ''' Five slots, indices 0 to 4, because a VB array bound is the upper index: slots 0 to 3 are
    ''' analog and slot 4 is digital. Must stay in step with ch0 to ch4, since the wrap code in
    ''' ProcessBinaryData checks types in this array but writes through those fields.
    ''' </summary>
    Private _Channels(4) As IChannel
    ''' <summary>
    ''' Requested rate for each channel; Start passes it to DeriveSampleRate, so it must be set
    ''' before Start.
    ''' </summary>
    Friend _SampleRatePerChannel As Double
    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' Each NewData event from this connection drives decoding through OnNewData.
    ''' </summary>
    Public WithEvents _Connection As New UsbConnection(GetType(DI245))
    Friend _commandBuffer() As Byte
    ''' <summary>
    ''' Gate checked by OnNewData; true only from the end of Start until Stop.
    ''' </summary>
    Private _acquiring As Boolean = False
    ''' <summary>
    ''' Interleaved ring of decoded samples, one element per scanned channel per scan; Start sizes
    ''' it to _channelsEnabled times DEFAULT_DATA_BUFFER_SIZE.
    ''' </summary>
    Private _DataBuffer() As Short
    ''' <summary>
    ''' Number of scan list entries set by Start, digital included; it splits a buffer position into
    ''' a scan index and a position within the scan.
    ''' </summary>
    Friend _channelsEnabled As Integer = 0
    Private _channelCounter As Integer = 0
    ''' <summary>
    ''' Next write position in _DataBuffer, counted in samples, not scans.
    ''' </summary>
    Private _headIndex As Integer = 0
    ''' <summary>
    ''' Read position in _DataBuffer for interleaved reads; ProcessBinaryData pushes it forward when
    ''' the head lands on it.
    ''' </summary>
    Friend _interleavedTailIndex As Integer = 0
    ''' <summary>
    ''' How many times the head has wrapped _DataBuffer; CalculateAvailableScans compares it with
    ''' _previousWrapCount to tell how far the reader lags.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    ''' <summary>
    ''' Last count from CalculateAvailableScans, refreshed after each decoded batch and sent as
    ''' Scans in NewData.
    ''' </summary>
    Friend _availableScans As Integer = 0
    ''' <summary>
    ''' Threshold the available scan count must reach before NewData is raised.
    ''' </summary>
    Private _newDataMinimum As Integer = 0
    ''' <summary>
    ''' Enabled channels in device scan order; an entry's index is its sample's position within each
    ''' scan.
    ''' </summary>
    Friend _scanList As New List(Of IChannel)
    Private _gainList() As Double
    Private _offsetList() As Double
    Private _asciData As String = ""
    Private _digitalChannelEnabled As Boolean = False

    ''' <summary>
    ''' Device clock in hertz used by GetActualSampleRate; DeriveSampleRate and Start use the
    ''' literal 8000 instead.
    ''' </summary>
    Private _BaseClockFrequency As Double = 8000.0
    Private _ClockDivider As List(Of Double)
    ''' <summary>
    ''' Aliases of _Channels(0) to _Channels(3); the constructor and ChangeChannelType always assign
    ''' both together.
    ''' </summary>
    Private ch0, ch1, ch2, ch3 As IChannel
    Private ch4 As IChannel
    Private _serialNumber As String
    ''' <summary>
    ''' Divider settings filled in by DeriveSampleRate through ByRef during Start and read again by
    ''' GetActualSampleRate.
    ''' </summary>
    Friend _SF As Integer
    Friend _AF As Integer
    Friend _Sinc4 As Integer
    ''' <summary>
    ''' Flash offset for Description; 1024 is a multiple of 512, so StoreToFlash writes the text
    ''' from position 0 of that block.
    ''' </summary>
    Private Const DI245_DESCRIPTION_OFFSET As Integer = 1024

#Region "Public Properties"

    ''' <summary>
    ''' Builds the default layout: slots 0 to 3 as voltage inputs and slot 4 as digital, each told
    ''' its own number, with a divider list holding 80 and empty cached text.
    ''' </summary>
    Public Sub New()
        ' The connection made with the device is decoded too, like one assigned to Connection.
        AddHandler _Connection.NewData, AddressOf OnNewData
        System.Array.Clear(_Channels, 0, _Channels.Count)
        ch0 = New DI245AnalogVoltageIn(Me)
        DirectCast(ch0, DI245AnalogVoltageIn)._Number = 0
        _Channels(0) = ch0
        ch1 = New DI245AnalogVoltageIn(Me)
        DirectCast(ch1, DI245AnalogVoltageIn)._Number = 1
        _Channels(1) = ch1
        ch2 = New DI245AnalogVoltageIn(Me)
        DirectCast(ch2, DI245AnalogVoltageIn)._Number = 2
        _Channels(2) = ch2
        ch3 = New DI245AnalogVoltageIn(Me)
        DirectCast(ch3, DI245AnalogVoltageIn)._Number = 3
        _Channels(3) = ch3
        ch4 = New DI245DigitalIn(Me)
        DirectCast(ch4, DI245DigitalIn)._Number = 4
        _Channels(4) = ch4
        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 8000.0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(80)
        _serialNumber = ""
    End Sub
    ''' <summary>
    ''' A new list on each call, so adding or removing entries does not change the device, though
    ''' the channel objects in it are shared.
    ''' </summary>
    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            Return New List(Of IChannel)(_Channels)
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
    ''' <summary>
    ''' Returns a copy, so callers cannot change the stored divider list.
    ''' </summary>
    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property
    ''' <summary>
    ''' Queries the device only while the cache is empty; an empty reply leaves it empty, so the
    ''' next read queries again.
    ''' </summary>
    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get
            If _serialNumber = "" Then
                _serialNumber = GetSerialNumber()
            End If
            Return _serialNumber
        End Get
    End Property
    Public Property Connection As IConnection Implements IDevice.Connection
        Set(value As IConnection)
            _Connection = CType(value, UsbConnection)
            ' The constructor attaches the field's initial connection, and each assignment here
            ' adds another handler; none is removed. A value that is not a UsbConnection throws
            ' on the cast.
            AddHandler _Connection.NewData, AddressOf OnNewData
        End Set
        Get
            Return _Connection
        End Get
    End Property
    ''' <summary>
    ''' Compared with the available scan count after each decoded batch; with 0, every batch whose
    ''' count is not negative raises NewData.
    ''' </summary>
    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(ByVal value As Integer)
            _newDataMinimum = value
        End Set
    End Property
    ''' <summary>
    ''' Takes the same lock ProcessBinaryData holds while moving indices, so the count is never
    ''' computed from half-updated values.
    ''' </summary>
    Public ReadOnly Property NumberOfScansAvailable As Integer
        Get
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Replaces slot 0 to 3 with a fresh voltage or thermocouple object; slot 4, any other number
    ''' or any other type returns False with nothing changed. The new object gets only _Number here,
    ''' so settings on the old object are not carried over. Call before Start, since SetUpScanList
    ''' and ProcessBinaryData choose commands and decoding by the channel's type.
    ''' </summary>
    Public Function ChangeChannelType(ByVal number As Integer, newType As Type) As Boolean Implements IDevice.ChangeChannelType
        If newType Is GetType(DI245AnalogVoltageIn) Then
            Select Case number
                Case 0
                    ch0 = New DI245AnalogVoltageIn(Me)
                    DirectCast(ch0, DI245AnalogVoltageIn)._Number = 0
                    _Channels(0) = ch0
                Case 1
                    ch1 = New DI245AnalogVoltageIn(Me)
                    DirectCast(ch1, DI245AnalogVoltageIn)._Number = 1
                    _Channels(1) = ch1
                Case 2
                    ch2 = New DI245AnalogVoltageIn(Me)
                    DirectCast(ch2, DI245AnalogVoltageIn)._Number = 2
                    _Channels(2) = ch2
                Case 3
                    ch3 = New DI245AnalogVoltageIn(Me)
                    DirectCast(ch3, DI245AnalogVoltageIn)._Number = 3
                    _Channels(3) = ch3
                Case Else
                    Return False
            End Select
        ElseIf newType Is GetType(DI245ThermocoupleIn) Then
            Select Case number
                Case 0
                    ch0 = New DI245ThermocoupleIn(Me)
                    DirectCast(ch0, DI245ThermocoupleIn)._Number = 0
                    _Channels(0) = ch0
                Case 1
                    ch1 = New DI245ThermocoupleIn(Me)
                    DirectCast(ch1, DI245ThermocoupleIn)._Number = 1
                    _Channels(1) = ch1
                Case 2
                    ch2 = New DI245ThermocoupleIn(Me)
                    DirectCast(ch2, DI245ThermocoupleIn)._Number = 2
                    _Channels(2) = ch2
                Case 3
                    ch3 = New DI245ThermocoupleIn(Me)
                    DirectCast(ch3, DI245ThermocoupleIn)._Number = 3
                    _Channels(3) = ch3
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reports Success only if the connection says it is connected after Connect; any exception
    ''' becomes GeneralFailure.
    ''' </summary>
    Public Function Connect() As StartResultCode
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
    ''' Mirror of Connect: Success only when the connection reports itself disconnected afterwards.
    ''' </summary>
    Public Function Disconnect() As StartResultCode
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
    ''' <summary>
    ''' Setup runs in a fixed order: counters reset, rate programmed, scan list sent, buffer sized
    ''' from the scan list count, calibration computed, input drained, start command sent. The
    ''' buffer must be sized after SetUpScanList because its length depends on _channelsEnabled.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Dim cmds As String
        Dim data As String
        Dim watch As Stopwatch
        Dim Confirmation As Boolean = False
        Dim Divisor As Integer
        Dim Response() As Byte
        ' Interleaved indices and wrap counters restart at zero, and ResetChannels does the same
        ' for each channel, so no old position can point past the newly sized buffer.
        _headIndex = 0
        _interleavedTailIndex = 0
        _availableScans = 0
        _previousWrapCount = 0
        _currentWrapCount = 0
        _asciData = ""
        ResetChannels()
        Dim value2 As Integer = 0
        ' Counts only slots 0 to 3; the digital channel does not enter the rate calculation.
        Dim value1 As Integer = GetChannelsEnabled()
        DeriveSampleRate(_SampleRatePerChannel, value1, _SF, _AF, _Sinc4)
        ' Packs the three settings into one number: Sinc4 in the 4096s, AF in the 256s, SF below.
        ' For 10 Hz on one channel, DeriveSampleRate gives SF 99, AF 5 and Sinc4 0, so this is
        ' 5*256+99 = 1379.
        value2 = _Sinc4 * 4096 + _AF * 256 + _SF
        ' Divisor is the resulting rate in whole hertz: AF 5 and SF 99 give 8000 \ (100*8) = 10,
        ' and AF 0 with SF 15 gives 8000 \ 16 = 500. It is never sent below 5.
        If _AF = 0 Then
            Divisor = 8000 \ (_SF + 1)
        Else
            Divisor = 8000 \ ((_SF + 1) * (_AF + 3))
        End If
        If Divisor < 5 Then
            Divisor = 5
        End If
        ' Str puts a leading space before a positive number, which separates the command word from
        ' the first value; the second value gets an extra space, e.g. "xrate 1379  10" followed by
        ' a carriage return.
        cmds = "xrate" & Str(value2) & " " + Str(Divisor) + Chr(13)
        Dim output As Byte() = System.Text.Encoding.ASCII.GetBytes(cmds)
        _Connection.Write(output, 0, Len(cmds))
        Thread.Sleep(100)
        ' With no channel enabled the count is 0 and _channelsEnabled keeps its earlier value; at
        ' its initial 0 the buffer below is empty and ProcessBinaryData returns 0.
        value2 = SetUpScanList()
        If value2 > 0 Then
            _channelsEnabled = value2
        End If
        value2 = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
        ' ReDim takes the upper bound, so this gives exactly value2 elements.
        ReDim _DataBuffer(value2 - 1)
        Thread.Sleep(100)
        ' Slope and offset for each scanned channel come from that channel's input range.
        value2 = CalculateCalConstants(_scanList)

        Dim bytes As Integer
        Dim result As Integer
        Dim rawresult() As Byte
        Dim text1 As String
        ' Reads away replies left from the rate and scan-list commands so they cannot be taken for
        ' the start echo below.
        If _Connection.Available > 0 Then
            bytes = _Connection.Available
            ReDim rawresult(bytes - 1)
            result = _Connection.Read(rawresult, 0, bytes)
            text1 = System.Text.Encoding.ASCII.GetString(rawresult)
        End If
        ' Sends the three-byte start command; data is then set to its last two bytes, the echo to
        ' match.
        data = Chr(0) & Chr(83) & Chr(49)
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(data), 0, Len(data))
        data = Chr(83) & Chr(49)
        ReDim Response(0)
        Dim accumulate As String = ""
        watch = Stopwatch.StartNew()
        ' Reads one byte at a time into accumulate; a byte that breaks the prefix of the expected
        ' echo empties it, so a match needs both echo bytes in a row. The loop ends on a match or
        ' after COMMAND_TIMEOUT milliseconds, and in either case the flags below are set and
        ' Success is returned.
        Do While (Not Confirmation) And (watch.ElapsedMilliseconds < COMMAND_TIMEOUT)
            System.Threading.Thread.Sleep(5)
            If _Connection.Available > 0 Then
                result = _Connection.Read(Response, 0, 1)
                accumulate = accumulate + System.Text.Encoding.ASCII.GetString(Response)
                If accumulate = data Then
                    Confirmation = True
                End If
                For i As Integer = 0 To Len(accumulate) - 1
                    If accumulate.Substring(0) <> data.Substring(0, Len(accumulate)) Then
                        accumulate = ""
                    End If
                Next
            End If
        Loop
        'Run Acquisition
        _acquiring = True
        ' From here OnNewData decodes incoming bytes; before this, the command exchanges above
        ' consume what arrives.
        _Running = True
        Return StartResultCode.Success
    End Function
    ''' <summary>
    ''' Clears both flags first so OnNewData stops decoding, sends the three-byte stop command, then
    ''' after 100 ms reads and discards whatever is waiting so the next exchange starts with empty
    ''' input.
    ''' </summary>
    Public Sub [Stop]() Implements IDevice.Stop
        Dim data As String
        _acquiring = False
        _Running = False
        data = Chr(0) & Chr(83) & Chr(48)
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(data), 0, Len(data))
        Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim rawdata() As Byte
            Dim bytes As Integer = _Connection.Available
            ReDim rawdata(bytes)
            _Connection.Read(rawdata, 0, bytes)
        End If
    End Sub
    ''' <summary>
    ''' Fills buffer from offset on with scans interleaved values taken from the enabled channels'
    ''' own buffers; two channels and scans = 3 give a0 b0 a1 b1 a2 b2. Returns the scan count
    ''' written, or -1 if anything throws, for example when buffer is too short.
    ''' </summary>
    Public Function GetInterleavedData(Of T)(buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim scansAvailable As Integer = 0
            Dim currentChannel As Integer = offset
            Dim channelIndex As Integer = 0
            Dim Scan As Integer
            Dim totalScans As Integer
            Dim ChannelBuffer As IIn
            Dim channelQueues As New List(Of Queue(Of Short))
            Dim BufferQueue As Queue(Of Short)
            Dim ChannelData() As Short
            ' Each enabled channel is drained into a queue in slot order. The first enabled
            ' channel's Available is polled in a tight loop, without sleeping, until it reaches
            ' scans.
            For Each ChannelBuffer In Channels
                If ChannelBuffer.Enabled Then
                    While scansAvailable < scans
                        scansAvailable = ChannelBuffer.Available
                    End While
                    ' ReDim gives scans + 1 elements; only the first scans values are filled and
                    ' dequeued.
                    ReDim ChannelData(scans)
                    ChannelBuffer.GetData(ChannelData, 0, scans)
                    BufferQueue = New Queue(Of Short)(ChannelData)
                    channelQueues.Add(BufferQueue)
                End If
            Next
            For Scan = 0 To scans - 1
                ' Takes one value from each queue per scan in queue order, so each scan follows
                ' slot order.
                For channelIndex = 0 To _channelsEnabled - 1
                    buffer.SetValue(channelQueues(channelIndex).Dequeue, currentChannel)
                    currentChannel += 1
                Next
            Next

            ' After the For loop Scan equals scans, or 0 when scans is not positive, so that is
            ' the count returned.
            totalScans = Scan
            Return totalScans
        Catch ex As Exception
            Return -1
        End Try
    End Function
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap
#End Region
#Region "Public Device Specific"
    ''' <summary>
    ''' Getting queries the device each time. Setting pads with spaces or cuts to exactly 16
    ''' characters, writes the result to flash at DI245_DESCRIPTION_OFFSET and caches it: "Pump"
    ''' becomes "Pump" plus 12 spaces.
    ''' </summary>
    Public Property Description As String
        Get
            Return GetDescription()
        End Get
        Set(value As String)
            Dim status As Integer
            Dim truncatedDescription As String = ""
            If value.Length > 16 Then
                truncatedDescription = value.Substring(0, 16)
            ElseIf value.Length < 16 Then
                truncatedDescription = value & Space(16 - value.Length)
            Else
                truncatedDescription = value
            End If
            status = StoreToFlash(truncatedDescription, DI245_DESCRIPTION_OFFSET)
            _Description = truncatedDescription
        End Set
    End Property
    ''' <summary>
    ''' Runs on the connection's NewData event; bytes arriving while not acquiring stay in the
    ''' connection. During the 10 ms pause more bytes can arrive before decoding.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        If _acquiring Then
            System.Threading.Thread.Sleep(10)
            Dim result As Integer = ProcessBinaryData()
        End If
    End Sub

    ''' <summary>
    ''' Passes a gap notice on to this device's Gap subscribers with the same arguments.
    ''' </summary>
    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub

    ''' <summary>
    ''' Chooses divider settings for a per-channel rate; SF, AF and Sinc4 come back ByRef and the
    ''' return value is the rate they produce. With several channels the target becomes rate times
    ''' 10 times the channel count. Fast targets (above 64 Hz on one channel, 500 Hz or more on
    ''' several) use one divider: 500 Hz on one channel gives SF 15, AF 0, Sinc4 1 and returns
    ''' 8000/16 = 500. Slower targets search testSF 1 to 15 for the closest two-divider match.
    ''' </summary>
    Public Function DeriveSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer, ByRef SF As Integer, ByRef AF As Integer, ByRef Sinc4 As Integer) As Double
        Dim ActualSF As Integer
        Dim ActualAF As Integer
        Dim SampleError As Double = 10000
        Dim testSF As Integer
        Dim actualSample As Double
        Dim testSample As Double
        Dim virtualSampleRate As Double = SampleRate
        If ChannelCount > 1 Then
            virtualSampleRate = SampleRate * 10 * ChannelCount
        End If
        If (virtualSampleRate > 64.0) And (ChannelCount = 1) Then
            actualSample = 8000.0 / virtualSampleRate - 1.0
            actualSample = Math.Round(actualSample, MidpointRounding.AwayFromZero)
            ActualSF = 0
            ActualAF = CInt(actualSample)
        ElseIf (virtualSampleRate >= 500.0) And (ChannelCount > 1) Then
            actualSample = 8000.0 / virtualSampleRate - 1.0
            actualSample = Math.Round(actualSample, MidpointRounding.AwayFromZero)
            ActualSF = 0
            ActualAF = CInt(actualSample)
        Else
            ' Tracing 10 Hz on one channel: testSF 4 gives 113 with an error of -0.025, then
            ' testSF 5 gives 8000/10/8 - 1 = 99 with an error of exactly 0, so the loop stops
            ' there.
            For testSF = 1 To 15
                actualSample = 8000.0 / virtualSampleRate / (testSF + 3) - 1.0
                actualSample = Math.Round(actualSample, MidpointRounding.AwayFromZero)
                ' The second divider is capped at 123, so very slow targets settle on the closest
                ' reachable rate rather than an exact one.
                If actualSample > 123 Then
                    actualSample = 123
                End If
                testSample = virtualSampleRate - 8000.0 / (actualSample + 1.0) / (testSF + 3)
                If testSample = 0 Then
                    ActualSF = testSF
                    ActualAF = CInt(actualSample)
                    Exit For
                Else
                    ' SampleError starts at 10000, so the first candidate is taken; later ones
                    ' must be strictly closer, so ties keep the lower testSF.
                    If (Math.Abs(testSample) < Math.Abs(SampleError)) Then
                        SampleError = testSample
                        ActualSF = testSF
                        ActualAF = CInt(actualSample)
                    End If
                End If
            Next
        End If
        ' The search values are swapped into the outputs: the divider found becomes SF and testSF
        ' becomes AF, which is 0 on the fast paths.
        SF = ActualAF
        AF = ActualSF
        ' Fast path: SF is held at 3 or more, so the single-divider rate never exceeds 8000/4 =
        ' 2000.
        If ActualSF = 0 Then
            If SF < 3 Then
                SF = 3
            End If
            ' Sinc4 is set when SF is below 16 and cleared otherwise.
            If SF < 16 Then
                Sinc4 = 1
            Else
                Sinc4 = 0
            End If
            Return 8000.0 / (SF + 1)
        Else
            ' The two-divider path always clears Sinc4; SF 99 with AF 5 returns 8000/8/100 = 10.
            Sinc4 = 0
            Return 8000.0 / (AF + 3) / (SF + 1)
        End If
    End Function

    ''' <summary>
    ''' Recomputes the per-channel rate from the _SF and _AF saved by the last Start, sharing the
    ''' device clock among ChannelCount channels; zero or fewer channels gives -1. After a 10 Hz
    ''' single-channel Start: 8000/100/8/1 = 10.
    ''' </summary>
    Friend Function GetActualSampleRate(ByVal SampleRate As Double, ByVal ChannelCount As Integer) As Double
        Dim actualSampleRate As Double = 0
        If ChannelCount > 0 Then
            If _AF > 0 Then
                'filtered sample rate
                actualSampleRate = _BaseClockFrequency / (_SF + 1) / (_AF + 3)
                Return actualSampleRate / ChannelCount
            Else
                'unfiltered sample rate
                actualSampleRate = _BaseClockFrequency / (_SF + 1)
                Return actualSampleRate / ChannelCount
            End If
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Counts enabled channels in slots 0 to 3 only; each Channels access builds a new list.
    ''' </summary>
    Friend Function GetChannelsEnabled() As Integer
        Dim count As Integer = 0
        For index As Integer = 0 To 3
            If Channels(index).Enabled Then
                count += 1
            End If
        Next
        Return count
    End Function
#End Region
#Region "Private Utility Methods"
    ''' <summary>
    ''' Counts the scans waiting in _DataBuffer between _interleavedTailIndex and _headIndex, judged
    ''' by how far _previousWrapCount lags _currentWrapCount; both callers in this class hold
    ''' SyncLock Me. Returns 0 with no channels, and -1 for a negative channel count, a reader ahead
    ''' of the writer, or an exception.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer
        Try
            If _channelsEnabled = 0 Then
                Return 0
            End If
            If _channelsEnabled < 0 Then
                Return -1
            End If
            Dim availableScans As Integer
            Select Case _previousWrapCount
                Case Is = _currentWrapCount
                    ' Same wrap: the samples from tail to head in whole scans; head 10 and tail 4
                    ' with 3 channels give 6 \ 3 = 2.
                    availableScans = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If availableScans < 0 Then
                        availableScans = 0
                    End If
                    Return availableScans
                ' Checked before the one-wrap case, since a count two or more behind would also
                ' match that case.
                Case Is < (_currentWrapCount - 1)
                    'if the reader gets more than one wrap behind in srcbuff
                    availableScans = DEFAULT_DATA_BUFFER_SIZE
                    If availableScans < 0 Then
                        availableScans = 0
                    End If
                    Return availableScans
                Case Is < _currentWrapCount
                    ' One wrap behind: once head reaches tail the full buffer size is reported,
                    ' otherwise the gap from head up to tail is taken off; with 3 channels, head
                    ' 30 and tail 60 give DEFAULT_DATA_BUFFER_SIZE - 10.
                    If (_headIndex >= _interleavedTailIndex) Then
                        Return DEFAULT_DATA_BUFFER_SIZE
                    Else
                        availableScans = DEFAULT_DATA_BUFFER_SIZE - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                        If availableScans < 0 Then
                            availableScans = 0
                        End If
                        Return availableScans
                    End If
                Case Else
                    Return -1
            End Select
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Sends the three-byte description query, waits 100 ms and takes whatever text the serial port
    ''' holds. Returns the 16 characters after the first "A9"; a reply under 19 characters, or one
    ''' too short after the marker, gives an empty string.
    ''' </summary>
    Private Function GetDescription() As String
        Dim cmd As String
        Dim Response As String
        cmd = Chr(0) & Chr(65) & Chr(57)
        Dim output1 As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(output1, 0, Len(cmd))
        Thread.Sleep(100)
        Response = _Connection._SerialPort.ReadExisting
        If Len(Response) >= 19 Then
            Try
                'parse out useful data from response // may have more than one elemented in the buffer
                Dim index As Integer = Response.IndexOf("A9")
                Response = Response.Substring(index + 2, 16)
            Catch ex As Exception
                Response = ""
            End Try
        Else
            Response = ""
        End If
        Return Response
    End Function
    ''' <summary>
    ''' Same exchange as GetDescription with another query: returns the 8 characters after the first
    ''' "N0", and a reply under 12 characters or too short after the marker gives an empty string.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim cmd As String
        Dim Response As String
        cmd = Chr(0) & Chr(78) & Chr(48)
        Dim output1 As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(output1, 0, Len(cmd))
        Thread.Sleep(100)
        Response = _Connection._SerialPort.ReadExisting
        If Len(Response) >= 12 Then
            Try
                'parse out useful data from response // may have more than one elemented in the buffer
                Dim index As Integer = Response.IndexOf("N0")
                Response = Response.Substring(index + 2, 8)
            Catch ex As Exception
                Response = ""
            End Try
        Else
            Response = ""
        End If
        Return Response
    End Function
    ''' <summary>
    ''' Empties the scan list and zeroes head, tail, wrap counts and Available on every channel of
    ''' the three known types, so each channel ring restarts together with the interleaved one.
    ''' Returns 0, or -1 if anything throws.
    ''' </summary>
    Private Function ResetChannels() As Integer
        Try
            _scanList.Clear()
            For Each Channel As IChannel In _Channels
                If TypeOf Channel Is DI245AnalogVoltageIn Then
                    DirectCast(Channel, DI245AnalogVoltageIn)._headIndex = 0
                    DirectCast(Channel, DI245AnalogVoltageIn)._tailIndex = 0
                    DirectCast(Channel, DI245AnalogVoltageIn)._currentWrapCount = 0
                    DirectCast(Channel, DI245AnalogVoltageIn)._previousWrapCount = 0
                    DirectCast(Channel, DI245AnalogVoltageIn)._Available = 0
                ElseIf TypeOf Channel Is DI245DigitalIn Then
                    DirectCast(Channel, DI245DigitalIn)._headIndex = 0
                    DirectCast(Channel, DI245DigitalIn)._tailIndex = 0
                    DirectCast(Channel, DI245DigitalIn)._currentWrapCount = 0
                    DirectCast(Channel, DI245DigitalIn)._previousWrapCount = 0
                    DirectCast(Channel, DI245DigitalIn)._Available = 0
                ElseIf TypeOf Channel Is DI245ThermocoupleIn Then
                    DirectCast(Channel, DI245ThermocoupleIn)._headIndex = 0
                    DirectCast(Channel, DI245ThermocoupleIn)._tailIndex = 0
                    DirectCast(Channel, DI245ThermocoupleIn)._currentWrapCount = 0
                    DirectCast(Channel, DI245ThermocoupleIn)._previousWrapCount = 0
                    DirectCast(Channel, DI245ThermocoupleIn)._Available = 0
                End If
            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' For each analog or thermocouple channel in the list, slope is the input span over 16384
    ''' steps and offset is the span's midpoint; digital channels get neither. A -10 to 10 range
    ''' gives slope 20/16384, about 0.00122, and offset 0. 16384 is the number of codes the 14-bit
    ''' decode in ProcessBinaryData can produce. Returns 0.
    ''' </summary>
    Private Function CalculateCalConstants(scanList As List(Of IChannel)) As Integer
        Dim ip As Integer = 0
        Dim InputMaxVoltage As Double
        Dim InputMinVoltage As Double
        Dim slope As Double
        For Each Channel As IChannel In scanList
            If GetType(IAnalogVoltage).IsAssignableFrom(Channel.GetType) = True Then
                InputMaxVoltage = DirectCast(Channel, DI245AnalogVoltageIn).InputRange.Maximum
                InputMinVoltage = DirectCast(Channel, DI245AnalogVoltageIn).InputRange.Minimum
                slope = (InputMaxVoltage - InputMinVoltage) / 16384
                DirectCast(Channel, DI245AnalogVoltageIn)._slope = slope
                DirectCast(Channel, DI245AnalogVoltageIn)._offset = (InputMaxVoltage + InputMinVoltage) / 2
            End If
            If GetType(IThermocouple).IsAssignableFrom(Channel.GetType) = True Then
                InputMaxVoltage = DirectCast(Channel, DI245ThermocoupleIn).InputRange.Maximum
                InputMinVoltage = DirectCast(Channel, DI245ThermocoupleIn).InputRange.Minimum
                slope = (InputMaxVoltage - InputMinVoltage) / 16384
                DirectCast(Channel, DI245ThermocoupleIn)._slope = slope
                DirectCast(Channel, DI245ThermocoupleIn)._offset = (InputMaxVoltage + InputMinVoltage) / 2
            End If
        Next
        Return ip
    End Function
    ''' <summary>
    ''' Decodes as many whole scans as the connection holds, two bytes per sample. Each sample goes
    ''' into _DataBuffer at the interleaved position and into its channel's buffer at the same scan
    ''' index; this works because _DataBuffer holds exactly DEFAULT_DATA_BUFFER_SIZE scans. Returns
    ''' the number of samples decoded, 0 when less than one scan is waiting or no channels are set,
    ''' and -1 on an exception or an unknown channel type.
    ''' </summary>
    Private Function ProcessBinaryData() As Integer
        Dim oe As New NewDataEventArgs
        Dim ge As New GapEventArgs
        Dim DIEnabled As Boolean
        Dim ChannelsEnabled As Integer
        Dim currentReadIndex As Integer
        DIEnabled = _Channels(4).Enabled
        If DIEnabled Then
            ChannelsEnabled = _channelsEnabled
        Else
            ChannelsEnabled = _channelsEnabled
        End If
        If ChannelsEnabled <= 0 Then
            Return 0
        End If
        Dim bytesReadable As Integer
        Dim scansReadable As Integer
        Dim rawData() As Byte
        Dim bufferLeft As Integer
        Dim subIndex As Integer = 0
        Dim channelNum As Integer = 0
        Dim tempIndex As Integer
        ' Only whole scans are read, and leftover bytes wait for the next event: with 3 channels
        ' and 20 bytes waiting, 20 \ 6 = 3 scans, 9 samples, 18 bytes read and 2 left.
        scansReadable = _Connection.Available \ (2 * ChannelsEnabled)
        bytesReadable = scansReadable * ChannelsEnabled
        bufferLeft = _DataBuffer.Count - _headIndex
        currentReadIndex = _headIndex
        Try
            If scansReadable >= 1 Then
                ' The lock covers the whole batch, so readers never see head, tail and wrap counts
                ' half-updated.
                SyncLock Me
                    ReDim rawData(2 * bytesReadable - 1)
                    _Connection.Read(rawData, 0, 2 * bytesReadable)
                    For subIndex = 0 To ((bytesReadable - 1) * 2) Step 2
                        ' Framing check on the low bit of each sample's first byte: it must be 0
                        ' for the first sample of a scan and 1 for the others. A mismatch raises
                        ' Gap with the interleaved position, but the sample is still decoded and
                        ' stored.
                        Select Case (currentReadIndex Mod ChannelsEnabled)
                            Case 0
                                If (rawData(subIndex) Mod 2) = 1 Then
                                    'mark gap event
                                    ge.Position = currentReadIndex
                                    RaiseEvent Gap(Me, ge)
                                End If
                            Case Else
                                If (rawData(subIndex) Mod 2) = 0 Then
                                    'mark gap event
                                    ge.Position = currentReadIndex
                                    RaiseEvent Gap(Me, ge)
                                End If
                        End Select
                        ' The position within the scan picks the channel through _scanList, so
                        ' this list's order must match the order SetUpScanList sent to the device.
                        channelNum = _scanList(currentReadIndex Mod ChannelsEnabled).Number
                        ' Analog decode: bits 1 to 7 of the second byte become bits 7 to 13, and
                        ' bits 1 to 7 of the first byte become bits 0 to 6; 8192 is then
                        ' subtracted, giving -8192 to 8191. Bytes 2 and 129 give 8192 + 1 - 8192 =
                        ' 1.
                        If TypeOf (_Channels(channelNum)) Is DI245AnalogVoltageIn Then
                            'assign a data value
                            _DataBuffer(currentReadIndex) = CShort((((rawData(subIndex + 1) And 254) << 6) Or ((rawData(subIndex) >> 1) And 127)) - 8192)
                            'assign a value (for when the data has been read
                            DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._channelBuffer(currentReadIndex \ ChannelsEnabled) = _DataBuffer(currentReadIndex)
                            ' The channel head moves to the next scan index and wraps to 0 at
                            ' DEFAULT_DATA_BUFFER_SIZE.
                            tempIndex = (currentReadIndex \ ChannelsEnabled) + 1
                            If tempIndex >= DEFAULT_DATA_BUFFER_SIZE Then tempIndex = 0
                            DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._headIndex = tempIndex
                            If DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._tailIndex = DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._headIndex Then
                                'the accumulating buffer has wrapped and is at the stale tailIndex: this data is unrecoverable
                                'increment tailIndex to take data off the end of the accumulating buffer
                                'when this happens old data is overwritten by new data w/out having been read first
                                DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._tailIndex += 1
                                If DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    DirectCast(_Channels(channelNum), DI245AnalogVoltageIn)._tailIndex = 0
                                End If
                            End If
                            ' The interleaved position advances one sample. At the end of
                            ' _DataBuffer it returns to 0 and the new wrap count is copied to
                            ' every channel, choosing the cast by slot type but writing through
                            ' ch0 to ch4.
                            currentReadIndex = Threading.Interlocked.Increment(currentReadIndex)
                            If currentReadIndex >= _DataBuffer.Length Then
                                'rollover condition
                                currentReadIndex = 0
                                _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)
                                If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                DirectCast(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(channelNum)) Is DI245ThermocoupleIn Then
                            'assign a data value
                            _DataBuffer(currentReadIndex) = CShort((((rawData(subIndex + 1) And 254) << 6) Or ((rawData(subIndex) >> 1) And 127)) - 8192)
                            'assign a value (for when the data has been read)
                            DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._channelBuffer(currentReadIndex \ ChannelsEnabled) = _DataBuffer(currentReadIndex)
                            ' Thermocouple samples use the same 14-bit decode and the same head,
                            ' tail and wrap handling as the voltage branch.
                            tempIndex = (currentReadIndex \ ChannelsEnabled) + 1
                            If tempIndex >= DEFAULT_DATA_BUFFER_SIZE Then tempIndex = 0
                            DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._headIndex = tempIndex
                            If DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._tailIndex = DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._headIndex Then
                                'the accumulating buffer has wrapped and is at the stale tailIndex: this data is unrecoverable
                                'increment tailIndex to take data off the end of the accumulating buffer
                                'when this happens old data is overwritten by new data w/out having been read first
                                DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._tailIndex += 1
                                If DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    DirectCast(_Channels(channelNum), DI245ThermocoupleIn)._tailIndex = 0
                                End If
                            End If
                            currentReadIndex = Threading.Interlocked.Increment(currentReadIndex)
                            If currentReadIndex >= _DataBuffer.Length Then
                                'rollover condition
                                currentReadIndex = 0
                                _currentWrapCount = System.Threading.Interlocked.Increment(_currentWrapCount)
                                If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                DirectCast(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                            End If
                        ElseIf TypeOf (_Channels(channelNum)) Is DI245DigitalIn Then
                            'assign a data value
                            _DataBuffer(currentReadIndex) = CShort((rawData(subIndex + 1) And 2) Or ((rawData(subIndex) And 128) >> 7))
                            'assign a value (for when the data has been read)
                            DirectCast(_Channels(channelNum), DI245DigitalIn)._channelBuffer(currentReadIndex \ ChannelsEnabled) = _DataBuffer(currentReadIndex)
                            ' The digital decode keeps two bits, bit 1 of the second byte as bit 1
                            ' and bit 7 of the first byte as bit 0, so values run 0 to 3; bytes
                            ' 128 and 2 give 3. Mod here wraps the head the same way the
                            ' comparisons do in the other branches.
                            DirectCast(_Channels(channelNum), DI245DigitalIn)._headIndex = ((currentReadIndex \ ChannelsEnabled) + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                            If DirectCast(_Channels(channelNum), DI245DigitalIn)._tailIndex = DirectCast(_Channels(channelNum), DI245DigitalIn)._headIndex Then
                                'the accumulating buffer has wrapped and is at the stale tailIndex: this data is unrecoverable
                                'increment tailIndex to take data off the end of the accumulating buffer
                                'when this happens old data is overwritten by new data w/out having been read first
                                DirectCast(_Channels(channelNum), DI245DigitalIn)._tailIndex += 1
                                If DirectCast(_Channels(channelNum), DI245DigitalIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    DirectCast(_Channels(channelNum), DI245DigitalIn)._tailIndex = 0
                                End If
                            End If
                            currentReadIndex += 1
                            If currentReadIndex >= _DataBuffer.Length Then
                                'rollover condition
                                currentReadIndex = 0
                                _currentWrapCount += 1
                                If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                                    DirectCast(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                                Else
                                    DirectCast(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                                End If
                                DirectCast(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                            End If
                        Else
                            ' An unrecognised channel type returns -1 before _headIndex is set, so
                            ' samples stored so far in this batch are not counted as available.
                            Return -1
                        End If
                    Next
                    ' The batch's end position becomes the shared head that
                    ' CalculateAvailableScans measures from.
                    _headIndex = currentReadIndex
                    If currentReadIndex >= _DataBuffer.Length Then
                        'rollover condition
                        currentReadIndex = 0
                        _currentWrapCount += 1
                        If TypeOf (_Channels(0)) Is DI245AnalogVoltageIn Then
                            DirectCast(ch0, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        Else
                            DirectCast(ch0, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                        End If
                        If TypeOf (_Channels(1)) Is DI245AnalogVoltageIn Then
                            DirectCast(ch1, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        Else
                            DirectCast(ch1, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                        End If
                        If TypeOf (_Channels(2)) Is DI245AnalogVoltageIn Then
                            DirectCast(ch2, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        Else
                            DirectCast(ch2, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                        End If
                        If TypeOf (_Channels(3)) Is DI245AnalogVoltageIn Then
                            DirectCast(ch3, DI245AnalogVoltageIn)._currentWrapCount = _currentWrapCount
                        Else
                            DirectCast(ch3, DI245ThermocoupleIn)._currentWrapCount = _currentWrapCount
                        End If
                        DirectCast(ch4, DI245DigitalIn)._currentWrapCount = _currentWrapCount
                    End If
                    'this is the read pointer (interleave-capable)
                    'increment the pointer if incrementing the write pointer would run over the read pointer
                    If _headIndex = _interleavedTailIndex Then
                        'move tail one scan since the buffer is full and the head is going to clobber the tail
                        _interleavedTailIndex += 1
                        ' The tail moves by one sample position here, and wraps at the buffer
                        ' length.
                        If _interleavedTailIndex >= _DataBuffer.Length Then
                            _interleavedTailIndex = 0
                        End If
                    End If
                End SyncLock
                ' The count is refreshed under the lock, and NewData is raised after it is
                ' released; Scans carries the whole waiting backlog, not only this batch.
                SyncLock Me
                    _availableScans = CalculateAvailableScans()
                End SyncLock
                If (_availableScans >= _newDataMinimum) Then
                    oe.ChannelsEnabled = ChannelsEnabled
                    oe.Scans = _availableScans
                    RaiseEvent NewData(Me, oe)
                End If
                ' Number of samples decoded; two bytes were read for each.
                Return bytesReadable
            Else
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Sends one command per slot in slot order and rebuilds _scanList in that same order, so an
    ''' entry's list position equals its position in each scan. Enabled voltage and thermocouple
    ''' channels get a "chn" line with scan position and spec number, the digital channel gets "dchn
    ''' 1" or "dchn 0", and disabled analog channels send nothing. Returns the list count, digital
    ''' included.
    ''' </summary>
    Private Function SetUpScanList() As Integer
        _scanList.Clear()
        Dim chSpec As Integer
        Dim Response As Byte()
        Dim ClockResponse As Byte()
        Dim resAscii As String
        Dim clockResAscii As String
        'assume the scan list is in 0->n order
        Dim bytesRead As Integer
        Dim boundary As Integer = 0
        Dim ScanString As String
        For Each Channel As IChannel In _Channels
            If Channel.Enabled Then
                If TypeOf (Channel) Is DI245AnalogVoltageIn Then
                    _scanList.Add(Channel)
                    ' Voltage spec: gain index in the 256s, channel number below, with the &HE000
                    ' bits set; channel 2 with gain index 1 at position 0 gives 258 Or 57344 =
                    ' 57602, sent as "chn 0 57602".
                    chSpec = DirectCast(Channel, DI245AnalogVoltageIn)._gainIndex * 256 + Channel.Number
                    chSpec = chSpec Or &HE000
                    ScanString = "chn " + CStr(boundary) + " " + chSpec.ToString + vbCr
                    boundary += 1
                ElseIf TypeOf (Channel) Is DI245ThermocoupleIn Then
                    _scanList.Add(Channel)
                    ' Thermocouple spec adds &H1000 instead: channel 1 with gain index 0 gives
                    ' 4097.
                    chSpec = (&H1000 + (DirectCast(Channel, DI245ThermocoupleIn)._gainIndex * 256 + Channel.Number))
                    ScanString = "chn " + CStr(boundary) + " " + chSpec.ToString + vbCr
                    boundary += 1
                ElseIf TypeOf (Channel) Is DI245DigitalIn Then
                    _scanList.Add(Channel)
                    ' This command is written here and again by the shared write after the If
                    ' block.
                    ScanString = "dchn 1" & vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(ScanString), 0, Len(ScanString))
                    boundary += 1
                End If
                _Connection.Write(System.Text.Encoding.ASCII.GetBytes(ScanString), 0, Len(ScanString))
                Threading.Thread.Sleep(100)
                ' After 100 ms the reply is read, which empties the input before the next command.
                If _Connection.Available > 0 Then
                    ReDim Response(_Connection.Available)
                    bytesRead = _Connection.Read(Response, 0, _Connection.Available)
                    resAscii = System.Text.Encoding.ASCII.GetString(Response)
                End If
            Else
                If TypeOf (Channel) Is DI245DigitalIn Then
                    ScanString = "dchn 0" & vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(ScanString), 0, Len(ScanString))
                    Threading.Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        ReDim ClockResponse(_Connection.Available)
                        bytesRead = _Connection.Read(ClockResponse, 0, _Connection.Available)
                        clockResAscii = System.Text.Encoding.ASCII.GetString(ClockResponse)
                    End If
                End If
            End If
        Next
        Return _scanList.Count

    End Function
#End Region
#Region "Private DFU Device Specific Functions"
    ''' <summary>
    ''' Writes Data byte by byte into device flash: a first command carries the block start (offset
    ''' rounded down to a multiple of 512), each character goes at its position within that block,
    ''' and a closing "ewrite -1 -1" follows. Offset 1024 gives block 1024 and position 0; offset
    ''' 1030 would give block 1024 and position 6. Any runtime error jumps to Leave and returns -1,
    ''' otherwise 0.
    ''' </summary>
    Private Function StoreToFlash(ByVal Data As String, offset As Integer) As Integer
        Dim cmd As String
        Dim byteData() As Byte
        Dim startMarker As Integer
        Dim shift As Integer
        Dim i As Integer
        On Error GoTo Leave
        byteData = System.Text.Encoding.ASCII.GetBytes(Data)
        startMarker = offset Mod 512
        shift = offset - startMarker
        cmd = "ewrite -1 " + shift.ToString() + vbCr
        Dim output As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(output, 0, output.GetUpperBound(0) + 1)
        Thread.Sleep(100)
        For i = 0 To Len(Data) - 1
            ' Str adds a leading space, so the first character with code 80 goes out as "ewrite 0
            ' 80"; each write is followed by 100 ms, so a 16-character description takes at least
            ' 1.7 seconds.
            cmd = "ewrite" + Str(i + startMarker) + " " + byteData(i).ToString() + vbCr
            Dim output2 As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
            _Connection.Write(output2, 0, output2.GetUpperBound(0) + 1)
            Thread.Sleep(100)

        Next
        cmd = "ewrite -1 -1" + vbCr
        Dim output3 As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(output3, 0, output3.GetUpperBound(0) + 1)
        Return 0
Leave:
        Return -1
    End Function
#End Region
End Class
End Namespace
