' Runs acquisition for the DI-155 over its USB connection. Start configures the unit with ASCII
' commands and then waits for the echo of start. Only after that does each NewData event of the
' connection reach ProcessBinaryData, which decodes two-byte samples into the shared interleaved
' ring _DataBuffer and, in the same pass, into each channel's own ring, moving head, tail and wrap
' counters. CalculateAvailableScans turns those counters into a scan count, under SyncLock Me, for
' the device NewData event and NumberOfScansAvailable. Stop clears the acquiring flag before it
' sends its stop command.
Imports System.Threading
Namespace Devices
Partial Public Class DI155
    Friend Lockobject As New Object
    ''' <summary>
    ''' Cache behind SerialNumber; it stays empty until a serial-number read returns text.
    ''' </summary>
    Private _serialNumber As String

#Region "Connection"
    ''' <summary>
    ''' Backing field of Connection; its type is UsbConnection, so the property setter can only
    ''' store a UsbConnection here.
    ''' </summary>
    Public WithEvents _Connection As Connections.UsbConnection
    Public Property Connection As Connections.IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal value As Connections.IConnection)
            ' Implicit narrowing from IConnection to UsbConnection: any other IConnection
            ' implementation raises an InvalidCastException at this assignment.
            _Connection = value
            ' Each assignment subscribes OnNewData to the assigned connection's NewData event,
            ' which is how received bytes reach ProcessBinaryData.
            AddHandler _Connection.NewData, AddressOf OnNewData
        End Set
    End Property
#End Region


    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' _acquiring is set only after Start sees the start echo and is cleared first thing in
        ' Stop, so bytes that arrive during configuration stay queued for Start's own reads.
        If _acquiring Then
            ' The returned count (samples decoded, 0 when too few bytes are waiting, -1 on error)
            ' is not used.
            Dim count As Integer = ProcessBinaryData()
        End If
    End Sub

    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap

    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    'this variable stores the string that represents commands intended to be sent to the device from the application 
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False

#Region "Buffer Methods"
    '*********************************************************************************************************************
    'This is the last member in a series of methods that are intended to return I/O streams for a given __channel__, these
    'methods can be exposed to the consumer by implementing them in one or all IIn, IInOut and IOut interfaces. This makes
    'them available to all channels that derive from these interface. Essentially, this method will only be invoked on 
    'channels that directly control retrieval of data.
    '
    'This group and other __device collections__ should come at the beginning of the member group "__Required by IDevices__"

    Private _DataBuffer() As Int16
    ''' <summary>
    ''' Number of slots per scan. Start sets it to the scan-list length, and every division and Mod
    ''' on the interleaved ring uses it, so it must stay constant while acquiring.
    ''' </summary>
    Friend _channelsEnabled As Int32 = 0
    ''' <summary>
    ''' Divider value that Start sends with the srate command.
    ''' </summary>
    Private _channelCounter As Int32 = 0
    ''' <summary>
    ''' Next slot ProcessBinaryData writes in _DataBuffer; decoding works on a local copy, which is
    ''' stored back after each batch.
    ''' </summary>
    Private _headIndex As Int32 = 0     'the index of the head of the buffer
    Friend _interleavedTailIndex As Int32 = 0   'the index of the tail of the interleaved buffer (interleaved buffer is SHARED by all channels)
    ''' <summary>
    ''' Incremented each time the write position passes the end of _DataBuffer, then copied into the
    ''' wrap count of each input channel field.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    ''' <summary>
    ''' Compared with _currentWrapCount by CalculateAvailableScans; Start zeroes it.
    ''' </summary>
    Friend _previousWrapCount As Integer = 0
    ''' <summary>
    ''' Last result of CalculateAvailableScans, reported as Scans in the device NewData event.
    ''' </summary>
    Private _availableScans As Integer = 0
    '*********************************************************************************************************************

#End Region

    ''' <summary>
    ''' Fewest available scans for which ProcessBinaryData raises NewData; with the default 0, every
    ''' decoded batch raises it.
    ''' </summary>
    Private _newDataMinimum As Integer = 0
    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(ByVal value As Integer)
            _newDataMinimum = value
        End Set
    End Property

    ''' <summary>
    ''' Enabled input channels in slot order: slot k of each scan in the incoming stream belongs to
    ''' _scanList(k).
    ''' </summary>
    Private _scanList As List(Of Channels.IChannel)
    Private _gainList() As Double
    Private _offsetList() As Double

    Public ReadOnly Property NumberOfScansAvailable As Integer
        Get
            ' Takes the same lock ProcessBinaryData holds while it moves the indices, so head,
            ' tail and wrap counts are read as one consistent set.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property

    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
        ' Channel types are fixed for this device, and every request returns False.
        Return False
    End Function

    Public Function Connect() As StartResultCode
        ' Success only when the connection reports connected after Connect; any exception also
        ' maps to GeneralFailure.
        Try
            _Connection.Connect()
            If _Connection.IsConnected Then
                Return StartResultCode.Success
            End If
            Return StartResultCode.GeneralFailure
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

    Public Function DisConnect() As StartResultCode
        ' Mirror of Connect: Success only when the connection reports disconnected afterwards.
        Try
            _Connection.Disconnect()
            If Not _Connection.IsConnected Then
                Return StartResultCode.Success
            End If
            Return StartResultCode.GeneralFailure
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

    ''' <summary>
    ''' Sends its commands in a fixed order: NUL plus N0, the slist entries, srate, bin, then start.
    ''' Each is followed by a pause and a drain of any reply. Decoding is enabled only after the
    ''' start echo arrives, and the result is Success or GeneralFailure.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Dim startCommand As String
        Dim started As Boolean = False
        ' Zeroes the interleaved ring's indices and wrap counts, so CalculateAvailableScans starts
        ' from an empty buffer.
        _headIndex = 0
        _interleavedTailIndex = 0
        _availableScans = 0
        _currentWrapCount = 0
        _previousWrapCount = 0
        _asciData = ""
        ' ResetChannels also empties _scanList, which SetUpScanList rebuilds below.
        ResetChannels()
        Dim echo As String
        Dim timer As System.Diagnostics.Stopwatch
        Dim oneByte() As Byte
        ' Recounts enabled channels into _channelsEnabled and sets _channelCounter. The returned
        ' rate is discarded, and both fields are replaced further down.
        DeriveSampleRate(_SampleRate)
        If Not _Connection.IsConnected Then
            _Connection.Connect()
        End If
        Dim result As Integer
        Dim cmd As String
        Dim cmdBytes() As Byte
        Dim nullBytes() As Byte
        ' Drains anything already queued on the connection, so later reads see only replies to the
        ' commands sent here; the text is decoded but never examined.
        If _Connection.Available > 0 Then
            Dim available As Integer = _Connection.Available
            Dim numRead As Integer
            Dim buf(available - 1) As Byte
            numRead = _Connection.Read(buf, 0, available)
            Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
        End If
        ' A NUL character followed by N0 is written first; the 100 ms pause gives the unit time to
        ' reply before the next drain.
        cmd = vbNullChar & "N0"
        nullBytes = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(nullBytes, 0, Len(cmd))
        Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim available As Integer = _Connection.Available
            Dim numRead As Integer
            Dim buf(available - 1) As Byte
            numRead = _Connection.Read(buf, 0, available)
            Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
        End If
        ' Sends one slist command per enabled input channel and returns how many were listed,
        ' which becomes the scan width.
        result = SetUpScanList()
        If result >= 0 Then
            _channelsEnabled = result
        End If
        ' Derives the srate divider from channel 0's sample rate and the scan width. For example,
        ' a rate of 100 with 4 channels gives CInt(750000 / 400) = 1875. At least one listed
        ' channel is needed, since a zero width makes the divisor zero.
        _channelCounter = CInt(750000.0 / (Me.Channels(0).SampleRate * _channelsEnabled))
        ' Every command here is ASCII with a CR terminator, and Len(cmd) equals the byte count
        ' because ASCII encodes one byte per character.
        cmd = "srate " & _channelCounter & vbCr
        cmdBytes = System.Text.Encoding.ASCII.GetBytes(cmd)
        _Connection.Write(cmdBytes, 0, Len(cmd))
        Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim available As Integer = _Connection.Available
            Dim numRead As Integer
            Dim buf(available - 1) As Byte
            numRead = _Connection.Read(buf, 0, available)
            Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
        End If
        ' The interleaved ring holds DEFAULT_DATA_BUFFER_SIZE scans with one slot per listed
        ' channel, so its length is a multiple of _channelsEnabled. ProcessBinaryData relies on
        ' this to keep headIndex \ _channelsEnabled below DEFAULT_DATA_BUFFER_SIZE.
        result = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
        ReDim _DataBuffer(result - 1)
        Thread.Sleep(100)
        ' Sets the _slope of each listed analog and frequency channel from its input range; the
        ' returned count is always 0 and is not checked.
        result = CalculateCalConstants(_scanList)
        If _Connection.Available > 0 Then
            Dim available As Integer = _Connection.Available
            Dim numRead As Integer
            Dim buf(available - 1) As Byte
            numRead = _Connection.Read(buf, 0, available)
            Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
        End If
        cmd = "bin" & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
        Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim available As Integer = _Connection.Available
            Dim numRead As Integer
            Dim buf(available - 1) As Byte
            numRead = _Connection.Read(buf, 0, available)
            Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
        End If
        ' Indices are zeroed again just before the start command, after all configuration replies
        ' have been drained; _previousWrapCount is not touched here.
        _headIndex = 0
        _interleavedTailIndex = 0
        _currentWrapCount = 0
        _availableScans = 0
        ' Start waits up to 10 s for the device to echo the whole start command, CR included,
        ' and fails without it. Bytes read here are consumed and never decoded.
        startCommand = "start" & vbCr
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(startCommand), 0, Len(startCommand))
        ' Echo bytes are read one at a time, so reading stops right after the CR and any bytes
        ' that follow stay queued for ProcessBinaryData.
        ReDim oneByte(0)
        echo = ""
        timer = New System.Diagnostics.Stopwatch
        timer.Start()
        ' The 5 ms sleep between polls keeps the wait from spinning; the loop ends on the full
        ' echo or when COMMAND_TIMEOUT passes.
        While Not started And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
            Thread.Sleep(5)
            If _Connection.Available > 0 Then
                Dim numRead As Integer = _Connection.Read(oneByte, 0, 1)
                echo += System.Text.Encoding.ASCII.GetString(oneByte)
                If echo = startCommand Then
                    started = True
                End If
                ' Whenever the collected text stops being a prefix of the start command it is
                ' cleared, so bytes that come before the echo are dropped. For example, receiving
                ' x and then s leaves echo empty after x and "s" after s.
                For index As Integer = 0 To Len(echo) - 1
                    If echo.Substring(0) <> startCommand.Substring(0, Len(echo)) Then
                        echo = ""
                    End If
                Next
            End If
        End While
        ' Without the echo, Start returns before setting _acquiring, so incoming data is still
        ' ignored.
        If Not started Then Return StartResultCode.GeneralFailure
        ' From here on OnNewData may decode incoming bytes.
        _acquiring = True
        _Running = True
        Return StartResultCode.Success
    End Function

    Public Sub [Stop]() Implements IDevice.Stop
        ' Both flags are cleared before the stop command, so bytes that keep arriving are no
        ' longer decoded by OnNewData.
        _acquiring = False
        _Running = False
        ' Writes NUL plus S0; after a 100 ms pause any reply is read and discarded.
        Dim cmd As String = vbNullChar & "S0"
        _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
        Thread.Sleep(100)
        If _Connection.Available > 0 Then
            Dim buf() As Byte
            Dim available As Integer = _Connection.Available
            ReDim buf(available)
            _Connection.Read(buf, 0, available)
        End If
    End Sub

    ''' <summary>
    ''' Copies scans samples from each enabled input channel, in Channels order, into buffer from
    ''' offset onward in channel-interleaved order. For example, scans = 2 with enabled inputs A and
    ''' B writes A0 B0 A1 B1 at offset to offset + 3 and returns 2.
    ''' </summary>
    Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim available As Integer = 0
            Dim position As Integer = offset
            Dim i As Integer = 0
            Dim queues As New List(Of Queue(Of Short))
            For Each ch As Channels.IChannel In Me.Channels
                If GetType(Channels.IIn).IsAssignableFrom(ch.GetType) AndAlso ch.Enabled Then
                    ' Spins without sleeping, re-reading Available while the local available is
                    ' below scans; available carries over from one channel to the next.
                    While available < scans
                        available = CType(ch, Channels.IIn).Available
                    End While
                    ' Array of scans + 1 elements; GetData is asked for scans values, and the last
                    ' element of the queue is never dequeued below.
                    Dim data(scans) As Short
                    CType(ch, Channels.IIn).GetData(Of Short)(data, 0, scans)
                    Dim queue As New Queue(Of Short)(data)
                    queues.Add(queue)
                End If
            Next
            ' Queue i belongs to the i-th enabled input channel. If there are fewer queues than
            ' _channelsEnabled, the inner loop throws inside the Try and -1 is returned.
            Dim lastScan As Integer = scans - 1
            Dim lastChannel As Integer = _channelsEnabled - 1
            Dim scan As Integer
            For scan = 0 To lastScan
                For i = 0 To lastChannel
                    buffer.SetValue(queues(i).Dequeue(), position)
                    position += 1
                Next
            Next
            ' After the For loop, scan equals lastScan + 1, which is scans; with scans = 0 nothing
            ' is written and 0 is returned.
            Dim count As Integer = scan
            Return count
        Catch ex As Exception
            ' Any failure returns -1, including a buffer too small for offset + scans × channels.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts enabled channels through DeriveChannelCounter, then returns the rate that the counter
    ''' yields. For example, 4 enabled channels and a request of 100 give a counter of 750000 × 4 /
    ''' 100 = 30000, and 750000 × 4 / 30000 = 100.
    ''' </summary>
    Private Function DeriveSampleRate(ByVal _SampleRate As Double) As Double
        _channelCounter = DeriveChannelCounter(_SampleRate)
        Return 750000.0 * (_channelsEnabled / _channelCounter)
    End Function

    Private Function DeriveChannelCounter(ByVal _SampleRate As Double) As Integer
        ' Counts every enabled channel in _Channels, the output channel included, whereas
        ' SetUpScanList lists only the four input types.
        _channelsEnabled = 0
        For Each ch As Channels.IChannel In _Channels
            If ch.Enabled Then
                _channelsEnabled += 1
            End If
        Next
        ' With no enabled channel the counter is set to 0.
        If _channelsEnabled > 0 Then
            _channelCounter = Math.Round(Math.Round(750000 * _channelsEnabled / _SampleRate))
        Else
            _channelCounter = 0
        End If
        Return _channelCounter
    End Function

    ''' <summary>
    ''' Resets buffer manegement members of each channel object to their unconnected non-acquiring state 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Note: Make sure channel objects are up to date with their setting BEFORE calling this method.
    ''' The first thing this method does is clear the existing Scan List. Consumer classes should not 
    ''' modify the device channel list and restart device (to update the scanList) until such time
    ''' that the device is explicitly stopped. 
    ''' </remarks>
    Private Function ResetChannels() As Integer
        Try
            _scanList.Clear()
            For Each ch As Channels.IChannel In _Channels
                'initialize channels 
                If TypeOf ch Is Channels.DI155AnalogVoltageIn Then
                    CType(ch, Channels.DI155AnalogVoltageIn)._headIndex = 0
                    CType(ch, Channels.DI155AnalogVoltageIn)._tailIndex = 0
                    CType(ch, Channels.DI155AnalogVoltageIn)._currentWrapCount = 0
                    CType(ch, Channels.DI155AnalogVoltageIn)._previousWrapCount = 0
                    CType(ch, Channels.DI155AnalogVoltageIn)._Available = 0
                ElseIf TypeOf ch Is Channels.DI155DigitalIn Then
                    CType(ch, Channels.DI155DigitalIn)._headIndex = 0
                    CType(ch, Channels.DI155DigitalIn)._tailIndex = 0
                    CType(ch, Channels.DI155DigitalIn)._currentWrapCount = 0
                    CType(ch, Channels.DI155DigitalIn)._previousWrapCount = 0
                    CType(ch, Channels.DI155DigitalIn)._Available = 0
                ElseIf TypeOf ch Is Channels.DI155FrequencyIn Then
                    CType(ch, Channels.DI155FrequencyIn)._headIndex = 0
                    CType(ch, Channels.DI155FrequencyIn)._tailIndex = 0
                    CType(ch, Channels.DI155FrequencyIn)._currentWrapCount = 0
                    CType(ch, Channels.DI155FrequencyIn)._previousWrapCount = 0
                    CType(ch, Channels.DI155FrequencyIn)._Available = 0
                ElseIf TypeOf ch Is Channels.DI155CounterIn Then
                    CType(ch, Channels.DI155CounterIn)._headIndex = 0
                    CType(ch, Channels.DI155CounterIn)._tailIndex = 0
                    CType(ch, Channels.DI155CounterIn)._currentWrapCount = 0
                    CType(ch, Channels.DI155CounterIn)._previousWrapCount = 0
                    CType(ch, Channels.DI155CounterIn)._Available = 0
                End If
            Next
            ' Returns 0 on success and -1 if any step throws; Start does not check the result.
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function SetUpScanList() As Integer
        '_scanList is rebuilt based on enabled channels
        _scanList.Clear()

        Dim cnt As Integer
        Dim enabledCount As Integer = 0
        Dim count As Integer = 0
        ' Walks _Channels in array order (0, 1, 2, 3, 8, 9, 10, 11), so slot numbers follow that
        ' order among the enabled inputs: with channels 1 and 8 enabled, channel 1 gets slot 0 and
        ' channel 8 gets slot 1.
        For Each ch As Channels.IChannel In _Channels

            If TypeOf ch Is Channels.DI155AnalogVoltageIn Then
                If ch.Enabled Then
                    _scanList.Add(ch)
                    cnt = CType(ch, Channels.DI155AnalogVoltageIn)._gainIndex
                    ' The slist argument packs the gain index above the channel number: gain index
                    ' 2 on channel 3 gives (2 << 8) + 3 = 515, sent as "slist 0 515" when it takes
                    ' the first slot.
                    cnt = (cnt << 8) + ch.Number
                    ' Build and send the command for the slist
                    Dim cmd As String = "slist " + count.ToString + " " + cnt.ToString + vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                    count += 1
                    ' Each command is followed by a 100 ms pause and a drain of the reply, so
                    ' listing k channels takes at least k × 100 ms.
                    Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        ' Dim buf(n) allocates n + 1 bytes; only Available bytes are requested,
                        ' and the reply text is not examined.
                        Dim buf(_Connection.Available) As Byte
                        Dim numRead As Integer = _Connection.Read(buf, 0, _Connection.Available)
                        Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
                    End If
                    enabledCount += 1
                End If
            ElseIf TypeOf ch Is Channels.DI155DigitalIn Then
                If ch.Enabled Then
                    _scanList.Add(ch)
                    ' Build and send the command for the slist
                    Dim cmd As String = "slist " + count.ToString + " " + ch.Number.ToString + vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                    count += 1
                    Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        Dim buf(_Connection.Available) As Byte
                        Dim numRead As Integer = _Connection.Read(buf, 0, _Connection.Available)
                        Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
                    End If
                    enabledCount += 1
                End If

            ElseIf TypeOf ch Is Channels.DI155FrequencyIn Then
                If ch.Enabled = True Then
                    _scanList.Add(ch)
                    ' Frequency channels pack their own _gainIndex the same way analog channels
                    ' do.
                    cnt = CType(ch, Channels.DI155FrequencyIn)._gainIndex
                    cnt = (cnt << 8) + ch.Number
                    ' Build and send the command for the slist
                    Dim cmd As String = "slist " + count.ToString + " " + cnt.ToString + vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                    count += 1
                    Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        Dim buf(_Connection.Available) As Byte
                        Dim numRead As Integer = _Connection.Read(buf, 0, _Connection.Available)
                        Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
                    End If
                    enabledCount += 1
                End If

            ElseIf TypeOf ch Is Channels.DI155CounterIn Then
                If ch.Enabled = True Then
                    _scanList.Add(ch)
                    ' Build and send the command for the slist
                    Dim cmd As String = "slist " + count.ToString + " " + ch.Number.ToString + vbCr
                    _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                    count += 1
                    Thread.Sleep(100)
                    If _Connection.Available > 0 Then
                        Dim buf(_Connection.Available) As Byte
                        Dim numRead As Integer = _Connection.Read(buf, 0, _Connection.Available)
                        Dim s As String = System.Text.Encoding.ASCII.GetString(buf)
                    End If
                    enabledCount += 1
                End If
            End If
        Next
        ' The list count is never negative, so Start always adopts it as the new scan width.
        Return _scanList.Count
    End Function

    Private _asciData As String = ""
    ''' <summary>
    ''' Does no parsing; it only returns the last computed scan count.
    ''' </summary>
    Private Function ProcessAscData() As Integer
        Return _availableScans
    End Function

    Private _gainIndex As Integer = 0
    ''' <summary>
    ''' The constructor sets this to 750000, the same figure that Start and DeriveSampleRate use as
    ''' a literal.
    ''' </summary>
    Private _BaseClockFrequency As Double
    Private _ClockDivider As List(Of Double)

    ''' <summary>
    ''' Called from OnNewData. Decodes as many whole scans as are waiting, writing each sample both
    ''' into _DataBuffer and into its channel's _channelBuffer, then raises NewData when enough
    ''' scans are available.
    ''' </summary>
    Private Function ProcessBinaryData() As Integer
        Dim buffargs As New NewDataEventArgs
        Dim gapargs As New GapEventArgs

        ' Nothing can be decoded before Start has set a positive scan width.
        If _channelsEnabled <= 0 Then
            Return 0
        End If

        ' Each sample is two bytes, and only whole scans are taken; totalBytes counts samples, not
        ' bytes. For example, 25 bytes waiting with 3 channels gives 25 \ 6 = 4 scans and 12
        ' samples, so 24 bytes are read and 1 byte stays queued for the next call.
        Dim scansPerRead As Integer = _Connection.Available \ (2 * (_channelsEnabled))      'Integer division, twice since reading 16bits/time
        Dim totalBytes As Integer = scansPerRead * _channelsEnabled
        Dim j As Integer = _DataBuffer.Count - _headIndex
        Dim i As Integer
        ' Works on a local copy of the head; _headIndex is written back only after the whole
        ' batch, inside the same lock.
        Dim headIndex As Integer = Me._headIndex
        Dim chanNum As Integer = 0

        Try
            If scansPerRead < 1 Then
                Return 0
            End If

            ' Serialises decoding with NumberOfScansAvailable and with the recount further down.
            SyncLock Me
                Dim buf(2 * totalBytes - 1) As Byte

                _Connection.Read(buf, 0, 2 * totalBytes)

                Dim q As Integer
                ' i steps over the first byte of each two-byte sample: 0, 2, and so on up to 2 ×
                ' (totalBytes − 1).
                For i = 0 To (totalBytes - 1) * 2 Step 2

                    'If a gap is detected if the channel read from the pattern does not correspond to the expected
                    If headIndex Mod _channelsEnabled = 0 Then
                        ' Bit 0 of a sample's first byte must be clear in the first slot of a scan
                        ' and set in every other slot. A mismatch raises Gap with the ring
                        ' position, but the sample is still decoded. For example, with 3 channels
                        ' a first byte of 0x05 at headIndex 6 (slot 0) fires Gap.
                        If (buf(i) Mod 2) = 1 Then
                            gapargs.Position = headIndex
                            RaiseEvent Gap(Me, gapargs)
                        End If
                    Else
                        If (buf(i) Mod 2) = 0 Then
                            gapargs.Position = headIndex
                            RaiseEvent Gap(Me, gapargs)
                        End If
                    End If

                    ' The slot, headIndex Mod _channelsEnabled, picks the scan-list entry, whose
                    ' channel number is then mapped to its index in _Channels.
                    chanNum = _scanList((headIndex) Mod _channelsEnabled).Number

                    ' Channels 8 to 11 sit at indices 4 to 7 in _Channels, so subtracting 4 maps,
                    ' for example, channel 9 to index 5; channels 0 to 3 are used as they are.
                    If chanNum > 7 Then chanNum -= 4

                    ' Select Case True runs the first branch whose TypeOf test holds for the
                    ' channel object.
                    Select Case True
                        Case TypeOf _Channels(chanNum) Is Channels.DI155AnalogVoltageIn

                            ' Drops bit 0 of both bytes and joins the remaining 7 + 7 bits into a
                            ' 14-bit value with the second byte high, then subtracts 0x2000. For
                            ' example, bytes 0x03 and 0x81 give (0x80 << 6) Or (0x02 >> 1) =
                            ' 0x2001, and minus 0x2000 that is 1; the full range is −8192 to 8191.
                            _DataBuffer(headIndex) = CType((buf(i + 1) And &HFE) << 6 Or (buf(i) And &HFE) >> 1, Integer) - &H2000

                            ' The channel ring index is the scan number within the interleaved
                            ' ring, headIndex \ _channelsEnabled, which stays below
                            ' DEFAULT_DATA_BUFFER_SIZE because the ring holds that many scans.
                            CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._channelBuffer(headIndex \ (_channelsEnabled)) = _DataBuffer(headIndex)

                            ' The channel head moves to the next scan and wraps to 0 at
                            ' DEFAULT_DATA_BUFFER_SIZE.
                            q = ((headIndex \ (_channelsEnabled)) + 1)
                            If q >= DEFAULT_DATA_BUFFER_SIZE Then q = 0
                            CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._headIndex = q

                            ' When the head reaches the tail the channel ring is full, so the tail
                            ' steps forward one and the oldest sample is overwritten rather than
                            ' blocking.
                            If CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._tailIndex = CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._headIndex Then
                                CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._tailIndex += 1
                                If CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    CType(_Channels(chanNum), Channels.DI155AnalogVoltageIn)._tailIndex = 0
                                End If
                            End If

                            ' Interlocked.Increment returns the incremented value, so this is
                            ' headIndex + 1 on the local copy.
                            headIndex = Interlocked.Increment(headIndex)
                            ' At the end of the interleaved ring the position restarts at 0 and
                            ' the wrap count rises. The count is then copied into each input
                            ' channel field, so their wrap bookkeeping matches the device's.
                            If headIndex >= Me._DataBuffer.Length Then
                                'the interleaved buffer has wrapped AROUND
                                headIndex = 0
                                Me._currentWrapCount = Interlocked.Increment(Me._currentWrapCount)

                                Interlocked.Exchange(ch0._currentWrapCount, Me._currentWrapCount)
                                ch1._currentWrapCount = Me._currentWrapCount
                                ch2._currentWrapCount = Me._currentWrapCount
                                ch3._currentWrapCount = Me._currentWrapCount
                                ch8._currentWrapCount = Me._currentWrapCount
                                ch9._currentWrapCount = Me._currentWrapCount
                                ch10._currentWrapCount = Me._currentWrapCount
                            End If

                        ' Shifts bind tighter than And, and And tighter than Or, so the digital
                        ' value is bits 1 to 4 of the second byte Or bit 7 of the first byte moved
                        ' to bit 0, giving 0 to 31. For example, bytes 0x80 and 0x06 give 0x06 Or
                        ' 1 = 7.
                        Case TypeOf _Channels(chanNum) Is Channels.DI155DigitalIn

                            'the interleaved buffer is a SHARED resource that is used differently for each subtype of channel.
                            'in the DI155's case, the interleaved buffer is used to store converted ADC data from all channels.
                            _DataBuffer(headIndex) = CShort(buf(i + 1) And &H1E Or (buf(i) And &H80) >> 7)

                            'this buffer is used to populate the device-derived IChannelObject's _headIndex property as well as its individual channel buffers
                            'raising input events will pass the IChannelObject._headindex and tailindex to keep the channel's buffers synced with that of the device
                            CType(_Channels(chanNum), Channels.DI155DigitalIn)._channelBuffer(headIndex \ (_channelsEnabled)) = _DataBuffer(headIndex)

                            ' Same wrap as the analog branch, written here with Mod: (scan + 1)
                            ' Mod DEFAULT_DATA_BUFFER_SIZE.
                            CType(_Channels(chanNum), Channels.DI155DigitalIn)._headIndex = ((headIndex \ (_channelsEnabled)) + 1) Mod DEFAULT_DATA_BUFFER_SIZE

                            If CType(_Channels(chanNum), Channels.DI155DigitalIn)._tailIndex = CType(_Channels(chanNum), Channels.DI155DigitalIn)._headIndex Then
                                CType(_Channels(chanNum), Channels.DI155DigitalIn)._tailIndex += 1
                                If CType(_Channels(chanNum), Channels.DI155DigitalIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    CType(_Channels(chanNum), Channels.DI155DigitalIn)._tailIndex = 0
                                End If
                            End If

                            headIndex += 1
                            If headIndex >= Me._DataBuffer.Length Then
                                'the interleaved buffer has wrapped AROUND
                                headIndex = 0
                                Me._currentWrapCount += 1
                                'Need to reset the current wrap count for ALL the Channel objects in the list
                                ch0._currentWrapCount = Me._currentWrapCount
                                ch1._currentWrapCount = Me._currentWrapCount
                                ch2._currentWrapCount = Me._currentWrapCount
                                ch3._currentWrapCount = Me._currentWrapCount
                                ch8._currentWrapCount = Me._currentWrapCount
                                ch9._currentWrapCount = Me._currentWrapCount
                                ch10._currentWrapCount = Me._currentWrapCount
                            End If

                        Case TypeOf _Channels(chanNum) Is Channels.DI155CounterIn
                            ' By operator precedence this is ((b1 And 0xFE) << 6) Or ((b0 >> 1)
                            ' And 0x7F): the same 14 bits as the analog branch but without the
                            ' 0x2000 offset, giving 0 to 16383. For example, bytes 0x03 and 0x81
                            ' give 0x2001 = 8193.
                            _DataBuffer(headIndex) = CShort((buf(i + 1) And &HFE) << 6 Or (buf(i) >> 1) And &H7F)

                            CType(_Channels(chanNum), Channels.DI155CounterIn)._channelBuffer(headIndex \ (_channelsEnabled)) = _DataBuffer(headIndex)

                            CType(_Channels(chanNum), Channels.DI155CounterIn)._headIndex = ((headIndex \ (_channelsEnabled)) + 1) Mod DEFAULT_DATA_BUFFER_SIZE

                            If CType(_Channels(chanNum), Channels.DI155CounterIn)._tailIndex = CType(_Channels(chanNum), Channels.DI155CounterIn)._headIndex Then
                                CType(_Channels(chanNum), Channels.DI155CounterIn)._tailIndex += 1
                                If CType(_Channels(chanNum), Channels.DI155CounterIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    CType(_Channels(chanNum), Channels.DI155CounterIn)._tailIndex = 0
                                End If
                            End If

                            headIndex += 1
                            If headIndex >= Me._DataBuffer.Length Then
                                'the interleaved buffer has wrapped AROUND
                                headIndex = 0
                                Me._currentWrapCount += 1
                                'Need to reset the current wrap count for ALL the Channel objects in the list
                                ch0._currentWrapCount = Me._currentWrapCount
                                ch1._currentWrapCount = Me._currentWrapCount
                                ch2._currentWrapCount = Me._currentWrapCount
                                ch3._currentWrapCount = Me._currentWrapCount
                                ch8._currentWrapCount = Me._currentWrapCount
                                ch9._currentWrapCount = Me._currentWrapCount
                                ch10._currentWrapCount = Me._currentWrapCount
                            End If

                        Case TypeOf _Channels(chanNum) Is Channels.DI155FrequencyIn

                            ' Frequency samples use the counter decoding unchanged.
                            _DataBuffer(headIndex) = CShort((buf(i + 1) And &HFE) << 6 Or (buf(i) >> 1) And &H7F)

                            CType(_Channels(chanNum), Channels.DI155FrequencyIn)._channelBuffer(headIndex \ (_channelsEnabled)) = _DataBuffer(headIndex)

                            CType(_Channels(chanNum), Channels.DI155FrequencyIn)._headIndex = ((headIndex \ (_channelsEnabled)) + 1) Mod DEFAULT_DATA_BUFFER_SIZE

                            If CType(_Channels(chanNum), Channels.DI155FrequencyIn)._tailIndex = CType(_Channels(chanNum), Channels.DI155FrequencyIn)._headIndex Then
                                CType(_Channels(chanNum), Channels.DI155FrequencyIn)._tailIndex += 1
                                If CType(_Channels(chanNum), Channels.DI155FrequencyIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                    CType(_Channels(chanNum), Channels.DI155FrequencyIn)._tailIndex = 0
                                End If
                            End If

                            headIndex += 1
                            If headIndex >= Me._DataBuffer.Length Then
                                'the interleaved buffer has wrapped AROUND
                                headIndex = 0
                                Me._currentWrapCount += 1
                                'Need to reset the current wrap count for ALL the Channel objects in the list
                                ch0._currentWrapCount = Me._currentWrapCount
                                ch1._currentWrapCount = Me._currentWrapCount
                                ch2._currentWrapCount = Me._currentWrapCount
                                ch3._currentWrapCount = Me._currentWrapCount
                                ch8._currentWrapCount = Me._currentWrapCount
                                ch9._currentWrapCount = Me._currentWrapCount
                                ch10._currentWrapCount = Me._currentWrapCount
                            End If

                        ' A channel type with no branch throws; the catch returns -1, and
                        ' _headIndex keeps its value from before the batch.
                        Case Else
                            Throw New NotImplementedException
                    End Select
                Next

                ' The new head is published once per batch.
                _headIndex = headIndex

                ' Only the final head of the batch is compared with the interleaved tail; if they
                ' meet, the tail moves forward one slot, wrapping at the ring length.
                If Me._headIndex = Me._interleavedTailIndex Then
                    ' A complete flush (interleaved) has occured
                    Me._interleavedTailIndex += 1
                    If Me._interleavedTailIndex >= Me._DataBuffer.Length Then
                        Me._interleavedTailIndex = 0
                    End If
                End If
            End SyncLock

            ' The recount happens under the lock, and NewData is raised after the lock is
            ' released.
            SyncLock Me
                _availableScans = CalculateAvailableScans()
            End SyncLock
            ' For example, with NewDataMinimum 10 and 8 scans available no event is raised, and
            ' those scans still count on the next batch.
            If Me._availableScans >= Me._newDataMinimum Then
                buffargs.ChannelsEnabled = _channelsEnabled
                buffargs.Scans = _availableScans

                RaiseEvent NewData(Me, buffargs)
            End If
            ' Returns the number of samples decoded (scans × channels), not bytes.
            Return totalBytes
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Computes how many scans are waiting in the interleaved ring from _headIndex,
    ''' _interleavedTailIndex and the two wrap counts; both callers in this class hold SyncLock Me.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer
        Try
            ' A zero width means nothing has been started; a negative width is reported as -1.
            If _channelsEnabled = 0 Then Return 0
            If _channelsEnabled < 0 Then Return -1
            ' The three cases below depend on how far _currentWrapCount is ahead of
            ' _previousWrapCount.
            Dim lastWrapCount As Integer = Me._previousWrapCount
            If lastWrapCount = Me._currentWrapCount Then
                ' Same pass: the scans between tail and head. For example, head 30, tail 6 and 3
                ' channels give 8; a head behind the tail is clamped to 0.
                Dim availableScans As Integer = (Me._headIndex - Me._interleavedTailIndex) \ _channelsEnabled
                If availableScans < 0 Then availableScans = 0
                Return availableScans
            End If
            ' more than one wrap count has occured since last read
            If lastWrapCount < Me._currentWrapCount - 1 Then
                ' Two or more wraps ahead: the ring is reported as full, DEFAULT_DATA_BUFFER_SIZE
                ' scans.
                Dim availableScans As Integer = DEFAULT_DATA_BUFFER_SIZE
                If availableScans < 0 Then availableScans = 0
                Return availableScans
            End If
            ' wrap count has advanced by 1
            If lastWrapCount < Me._currentWrapCount Then
                ' One wrap ahead: if the head has reached or passed the tail, the whole ring
                ' counts; otherwise the gap from head up to tail is subtracted. For example, tail
                ' 9, head 3 and 3 channels give DEFAULT_DATA_BUFFER_SIZE − 2.
                If Me._headIndex >= Me._interleavedTailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                Else
                    Dim availableScans As Integer = DEFAULT_DATA_BUFFER_SIZE - (Me._interleavedTailIndex - Me._headIndex) \ _channelsEnabled
                    If availableScans < 0 Then availableScans = 0
                    Return availableScans
                End If
            End If
            ' Reached only when _previousWrapCount is ahead of _currentWrapCount.
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function CalculateCalConstants(ByVal scanList As List(Of Channels.IChannel)) As Integer
        Dim count As Integer = 0
        Dim vMax As Double
        Dim vMin As Double
        Dim fMax As Double
        Dim fMin As Double
        Dim newSlope As Double
        Dim ch As Pribero.Channels.IChannel
        ' Visits only listed, and therefore enabled, input channels.
        For Each ch In scanList
            ' Any IAnalogVoltage is cast to DI155AnalogVoltageIn, so every such channel in the
            ' list must be of that class.
            If GetType(Channels.IAnalogVoltage).IsAssignableFrom(ch.GetType) Then
                vMax = (CType(ch, Channels.DI155AnalogVoltageIn).InputRange.Maximum)
                vMin = (CType(ch, Channels.DI155AnalogVoltageIn).InputRange.Minimum)
                ' One count of the 14-bit decoded value spans the input range divided by 16384;
                ' for example, a −10 to 10 range gives 20 / 16384 ≈ 0.00122 per count.
                newSlope = (vMax - vMin) / 16384.0
                CType(ch, Channels.DI155AnalogVoltageIn)._slope = newSlope
            End If
            If GetType(Channels.IFrequency).IsAssignableFrom(ch.GetType) Then
                fMax = (CType(ch, Channels.DI155FrequencyIn).InputRange.Maximum)
                fMin = (CType(ch, Channels.DI155FrequencyIn).InputRange.Minimum)
                ' The frequency slope uses only the maximum, so the minimum read above has no
                ' effect; a 0 to 1000 range gives 1000 / 16384 ≈ 0.061 per count.
                newSlope = (fMax) / 16384.0
                CType(ch, Channels.DI155FrequencyIn)._slope = newSlope
            End If
        Next
        ' count is never incremented, so 0 is always returned.
        Return count
    End Function

#Region "Methods to retrieve Serial Number and ROM from Unit"
    ''' <summary>
    ''' Queries the unit with info 6 and extracts an 8-character field from the reply; SerialNumber
    ''' calls it lazily.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Try
            ' A closed connection is opened here and is left open afterwards.
            Dim wasConnected As Boolean = False
            If Me._Connection.IsConnected Then
                wasConnected = True
            Else
                wasConnected = False
                Me._Connection.Connect()
            End If
            ' Discards stale input on the underlying serial port, so the reply is read from an
            ' empty buffer.
            Me._Connection._SerialPort.DiscardInBuffer()

            Me._Connection._SerialPort.Write("info 6" + vbCr)

            Dim timer As New System.Diagnostics.Stopwatch
            timer.Start()
            ' Waits up to 10 s for at least 12 bytes.
            While (Me._Connection._SerialPort.BytesToRead < 12) And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            ' ReadExisting takes whatever has arrived, which can be fewer than 12 bytes once the
            ' timeout ends.
            Dim resp As String = Me._Connection._SerialPort.ReadExisting

            ' Replies shorter than 18 characters give an empty result. Otherwise the 8 characters
            ' starting 7 past the "info 6" echo are returned, skipping the echo and one more
            ' character: "info 6" + CR + "12345678" yields "12345678".
            If Len(resp) >= 18 Then
                Try
                    Dim indexCommand As Integer = resp.IndexOf("info 6")
                    resp = resp.Substring(indexCommand + 7, 8)
                Catch ex As Exception
                    ' If too little text follows the echo, Substring throws and the result is
                    ' empty.
                    resp = ""
                End Try
            Else
                resp = ""
            End If
            Return resp
        Catch ex As Exception
            ' Any other failure returns Nothing, which SerialNumber handles like an empty string.
            Return Nothing
        End Try
    End Function
#End Region

End Class
End Namespace
