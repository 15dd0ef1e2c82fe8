' Configures a multichannel acquisition device over an IConnection and turns its binary stream
' into scaled sample points. Start counts the enabled channels, derives clock dividers for the
' requested rate, reads calibration factors, sends the scan list and clock settings, sizes an
' interleaved ring buffer and waits for the start echo. After that, each NewData event from the
' connection runs ProcessBinaryData. It decodes whole scans into both the interleaved buffer and
' each channel's own ring, checks a marker bit per point to raise Gap, and raises NewData once
' enough scans are waiting. Readers pull interleaved points with GetInterleavedData, which shares
' the head, tail and wrap-count state with the writer under SyncLock Me. CalculateAvailableScans
' turns that shared state into a count of scans.
Imports Pribero.Channels
Imports Pribero.Connections
Imports System.Threading

Namespace Devices
''' <summary>
''' Each instance owns one connection and seventeen channel objects. Their positions in _Channels
''' equal the channel numbers 0 to 16 set in the constructor, and ProcessBinaryData relies on that
''' match.
''' </summary>
Public Class DI718Bx
    Implements IDevice

    Friend Const ModelName As String = "DI-718Bx"
    Private _Channels As List(Of IChannel)
    ''' <summary>
    ''' Holds the requested rate going into Start. DeriveSampleRate replaces it with the rate the
    ''' chosen dividers actually produce, so a later Start asks for that achieved rate.
    ''' </summary>
    Friend _SampleRate As Double
    Private _Description As String
    ''' <summary>
    ''' This field is public and WithEvents, but OnNewData is attached only by the Connection
    ''' setter, so assigning the field directly leaves incoming data unprocessed.
    ''' </summary>
    Public WithEvents _Connection As IConnection = Nothing
    Private _scanList As List(Of IChannel)
    ''' <summary>
    ''' Clock that both dividers divide down; the rate formulas in DeriveClockDividers and
    ''' DeriveSampleRate use it as it stands.
    ''' </summary>
    Friend _BaseClockFrequency As Double
    ''' <summary>
    ''' Item 0 is the scan divider, searched over 0 to 255 and sent with the X command as two hex
    ''' digits. Item 1 is the per-scan divider, clamped to 0 to 32767 and sent with the M command as
    ''' four hex digits.
    ''' </summary>
    Friend _ClockDivider As List(Of Double)
    Private _Running As Boolean
    Private _acquiring As Boolean
    ''' <summary>
    ''' Number of scans that must be waiting before ProcessBinaryData raises NewData. With 0, every
    ''' batch raises it unless the count comes back -1.
    ''' </summary>
    Private _newDataMinimum As Integer
    ''' <summary>
    ''' Point index in _DataBuffer where ProcessBinaryData writes next. It stays a multiple of
    ''' _channelsEnabled because each batch holds whole scans.
    ''' </summary>
    Friend _headIndex As Integer = 0
    ''' <summary>
    ''' Point index in _DataBuffer that GetInterleavedData copies from next. ProcessBinaryData
    ''' pushes it forward one point if the head lands on it.
    ''' </summary>
    Friend _interleavedTailIndex As Integer = 0
    ''' <summary>
    ''' Holds points scan by scan in scan-list order. Start sizes it to _channelsEnabled times
    ''' DEFAULT_DATA_BUFFER_SIZE, so it keeps that many scans, and a point's index Mod
    ''' _channelsEnabled is its scan-list slot.
    ''' </summary>
    Private _DataBuffer() As Short
    ''' <summary>
    ''' Points per scan: the stride for decoding, for the buffer size and for every scan count.
    ''' Start sets it from the scan list, and ChannelsEnabled won't change it while acquiring.
    ''' </summary>
    Friend _channelsEnabled As Integer = 0
    ''' <summary>
    ''' Bumped each time the write position wraps to 0, and copied into every channel's own wrap
    ''' count.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    ''' <summary>
    ''' Wrap count the reader has reached. Its distance from _currentWrapCount selects the formula
    ''' in CalculateAvailableScans.
    ''' </summary>
    Friend _previousWrapCount As Integer = 0
    Private _asciData As String = ""
    Private _availableScans As Integer = 0
    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap
    ''' <summary>
    ''' Extra slots added to each scan in the rate formulas; with 0, only the enabled channels and
    ''' the per-scan divider count.
    ''' </summary>
    Friend _StorageEnabled As Integer = 0
    ''' <summary>
    ''' While True, the divider search tries scan dividers from 0. When False and the estimated scan
    ''' divider is 13 or more, the search starts at 13.
    ''' </summary>
    Friend _PGHFlag As Boolean = True
    ''' <summary>
    ''' One scale factor per gain index, read from the device in Start. A channel's _GainIndex must
    ''' be 0 to 3 to index it.
    ''' </summary>
    Private _CalConstant(0 To 3) As Double

#Region "New Channels"
    ''' <summary>
    ''' Kept as fields next to _Channels so ProcessBinaryData can copy the wrap count into each
    ''' channel by name.
    ''' </summary>
    Dim ch0, ch1, ch2, ch3, ch4, ch5, ch6, ch7, ch8, ch9, ch10, ch11, ch12, ch13, ch14, ch15 As DI718BxAnalogVoltageIn
    Dim ch16 As DI718BxDigital
#End Region

    Friend Lockobject As New Object()
    Private _serialNumber As String

#Region " Public Interface Members "
    ''' <summary>
    ''' Builds analog channels 0 to 15 and digital channel 16 in order, then sets the defaults: 100
    ''' for the rate, 14400 for the base clock, and dividers 144 and 0.
    ''' </summary>
    Public Sub New()
        Me._scanList = New List(Of IChannel)
        Me._BaseClockFrequency = 14400
        _acquiring = False
        _Running = False
        _newDataMinimum = 0
        Me._ClockDivider = New List(Of Double)
        Me._ClockDivider.Add(0)
        Me._ClockDivider.Add(0)

        _Channels = New List(Of IChannel)

        ch0 = New DI718BxAnalogVoltageIn(Me) : ch0._ChannelNumber = 0 : _Channels.Add(ch0)
        ch1 = New DI718BxAnalogVoltageIn(Me) : ch1._ChannelNumber = 1 : _Channels.Add(ch1)
        ch2 = New DI718BxAnalogVoltageIn(Me) : ch2._ChannelNumber = 2 : _Channels.Add(ch2)
        ch3 = New DI718BxAnalogVoltageIn(Me) : ch3._ChannelNumber = 3 : _Channels.Add(ch3)
        ch4 = New DI718BxAnalogVoltageIn(Me) : ch4._ChannelNumber = 4 : _Channels.Add(ch4)
        ch5 = New DI718BxAnalogVoltageIn(Me) : ch5._ChannelNumber = 5 : _Channels.Add(ch5)
        ch6 = New DI718BxAnalogVoltageIn(Me) : ch6._ChannelNumber = 6 : _Channels.Add(ch6)
        ch7 = New DI718BxAnalogVoltageIn(Me) : ch7._ChannelNumber = 7 : _Channels.Add(ch7)
        ch8 = New DI718BxAnalogVoltageIn(Me) : ch8._ChannelNumber = 8 : _Channels.Add(ch8)
        ch9 = New DI718BxAnalogVoltageIn(Me) : ch9._ChannelNumber = 9 : _Channels.Add(ch9)
        ch10 = New DI718BxAnalogVoltageIn(Me) : ch10._ChannelNumber = 10 : _Channels.Add(ch10)
        ch11 = New DI718BxAnalogVoltageIn(Me) : ch11._ChannelNumber = 11 : _Channels.Add(ch11)
        ch12 = New DI718BxAnalogVoltageIn(Me) : ch12._ChannelNumber = 12 : _Channels.Add(ch12)
        ch13 = New DI718BxAnalogVoltageIn(Me) : ch13._ChannelNumber = 13 : _Channels.Add(ch13)
        ch14 = New DI718BxAnalogVoltageIn(Me) : ch14._ChannelNumber = 14 : _Channels.Add(ch14)
        ch15 = New DI718BxAnalogVoltageIn(Me) : ch15._ChannelNumber = 15 : _Channels.Add(ch15)
        ch16 = New DI718BxDigital(Me) : ch16._ChannelNumber = 16 : _Channels.Add(ch16)

        ' Start replaces these through GetCalConstants, which divides each word it reads by 32768.
        ' Start fails if the factors can't be read, so acquisition never scales by 32768 itself.
        _CalConstant(0) = 32768
        _CalConstant(1) = 32768
        _CalConstant(2) = 32768
        _CalConstant(3) = 32768

        Me._SampleRate = 100
        Me._Description = ""
        Me._Running = False
        _acquiring = False
        Me._availableScans = 0
        Me._newDataMinimum = 0
        Me._BaseClockFrequency = 14400
        ' The divider list is built a second time here, so the values left after construction are
        ' 144 and 0, not the zeros above.
        Me._ClockDivider = New List(Of Double)
        Me._ClockDivider.Add(144)
        Me._ClockDivider.Add(0)
        _serialNumber = ""
    End Sub
    ''' <summary>
    ''' Takes the same lock as the writer, so head, tail and both wrap counts are read as one
    ''' consistent set. The result can be -1 when the wrap counts are inconsistent.
    ''' </summary>
    Public ReadOnly Property NumberOfScansAvailable() As Integer
        Get
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Every request is refused, so the channel types built in the constructor stay fixed.
    ''' </summary>
    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean Implements IDevice.ChangeChannelType
        Return False
    End Function
    Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
        Get
            ' Returns a new list holding the same channel objects. Callers can't add or remove
            ' channels, but changes to a channel, such as Enabled, reach this device.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property
    Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
        Get
            Try
                ' The serial number is fetched on first read and then cached; Connect also fills
                ' it. A cached empty string makes the next read query the device again.
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            Catch ex As Exception
                Throw ex
            End Try
        End Get
    End Property
    Public Property Connection() As Connections.IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal value As Connections.IConnection)
            ' The value must implement IConnectionIO, or the cast throws after the field is
            ' already set. Each assignment adds one more OnNewData handler and removes none, so a
            ' second assignment makes OnNewData run twice per event.
            _Connection = value
            AddHandler CType(_Connection, Connections.IConnectionIO).NewData, AddressOf OnNewData
        End Set
    End Property

    ''' <summary>
    ''' Copies the requested number of scans from the interleaved ring into buffer, starting at
    ''' offset, which counts points, not scans. Each pass takes at most what CalculateAvailableScans
    ''' reports. It returns scans * _channelsEnabled, or -1 if anything throws. Array.Copy throws,
    ''' and so -1 comes back, when T can't take the Short values by widening.
    ''' </summary>
    Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim scansPerChunk As Integer = 0
            Dim scansPerChunkLeft As Integer = scans
            Dim availableScans As Integer = 0
            Dim chunk1Points As Integer = 0
            Dim readSize As Integer = 0
            Dim loops As Integer = 0
            Dim iloops As Integer = 0
            Dim destinationIndex As Integer = offset
            While scansPerChunkLeft > 0
                SyncLock Me
                    availableScans = CalculateAvailableScans()
                End SyncLock
                ' The loop ends only when scansPerChunkLeft reaches 0. Until the device has
                ' delivered enough scans, the call keeps sleeping 50 ms whenever nothing is
                ' waiting.
                If availableScans <= 0 Then
                    Thread.Sleep(50)
                    loops += 1
                Else
                    SyncLock Me
                        ' A pass takes the smaller of what is waiting and what is still wanted.
                        ' For example, with 30 waiting and 12 wanted it copies 12 and the loop
                        ' ends.
                        If availableScans > scansPerChunkLeft Then
                            scansPerChunk = scansPerChunkLeft
                        Else
                            scansPerChunk = availableScans
                        End If
                        iloops += 1

                        'process first chunck
                        If _interleavedTailIndex + (scansPerChunk * _channelsEnabled) > (DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                            ' Reached when the copy runs past the buffer end. For example, with 2
                            ' channels, the tail 6 points before the end and 5 scans wanted, 6
                            ' points come from the end, the other 4 from index 0, and the tail
                            ' moves to 4. Crossing the end means the reader has caught up one
                            ' wrap, so _previousWrapCount takes the current count.
                            chunk1Points = (DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) - _interleavedTailIndex
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, destinationIndex, chunk1Points)
                            destinationIndex += chunk1Points
                            'process second chunk
                            System.Array.Copy(_DataBuffer, 0, buffer, destinationIndex, (scansPerChunk * _channelsEnabled) - chunk1Points)
                            _interleavedTailIndex = (scansPerChunk * _channelsEnabled) - chunk1Points
                            _previousWrapCount = _currentWrapCount
                            destinationIndex += (scansPerChunk * _channelsEnabled) - chunk1Points
                        ElseIf (_interleavedTailIndex + (scansPerChunk * _channelsEnabled)) = (DEFAULT_DATA_BUFFER_SIZE * _channelsEnabled) Then
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, destinationIndex, scansPerChunk * _channelsEnabled)
                            _interleavedTailIndex = 0
                            _previousWrapCount = _currentWrapCount
                            destinationIndex += scansPerChunk * _channelsEnabled
                        Else
                            ' A copy that stays inside the buffer only advances the tail.
                            System.Array.Copy(_DataBuffer, _interleavedTailIndex, buffer, destinationIndex, scansPerChunk * _channelsEnabled)
                            _interleavedTailIndex += (scansPerChunk * _channelsEnabled)
                            destinationIndex += scansPerChunk * _channelsEnabled
                            ' If the writer has wrapped two or more times since the reader last
                            ' caught up, the old count is pulled in. It becomes the current count
                            ' when the head is still ahead of the tail, otherwise one less, so
                            ' CalculateAvailableScans then uses its same-wrap or one-wrap formula.
                            ' For example, previous 0, current 3, head 50 and tail 30 set previous
                            ' to 3.
                            If (_previousWrapCount + 1) < _currentWrapCount Then
                                If _headIndex > _interleavedTailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If
                        scansPerChunkLeft -= scansPerChunk
                        scansPerChunk = 0
                    End SyncLock
                End If
            End While

            ' The return is the requested amount in points, not a sum of the copies; the two agree
            ' because the loop ends only when every scan is copied.
            readSize = scans * _channelsEnabled
            Return readSize
        Catch ex As Exception
            Return -1
        End Try
    End Function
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
            Return New List(Of Double)(Me._ClockDivider)
        End Get
    End Property
    Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
        Get
            Return Me._newDataMinimum
        End Get
        Set(ByVal value As Integer)
            Me._newDataMinimum = value
        End Set
    End Property
    Public ReadOnly Property ChannelsEnabled() As Integer
        Get
            ' Reading this property overwrites _channelsEnabled, which sets the point stride in
            ' ProcessBinaryData and the ring-buffer arithmetic, but only while not acquiring, so
            ' the stride never changes mid-stream.
            Dim enabled As Integer = 0
            ' Goes over all seventeen channels by index, through Channels, which builds a new copy
            ' of the list on every access.
            For i As Integer = 0 To 16
                If Channels.Item(i).Enabled Then
                    enabled += 1
                End If
            Next
            If Not _acquiring Then _channelsEnabled = enabled
            Return enabled
        End Get
    End Property


    ''' <summary>
    ''' Opens the connection and reads the serial number. Any exception, including one from the
    ''' serial query, gives GeneralFailure even if the link is up.
    ''' </summary>
    Public Function Connect() As StartResultCode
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

    ''' <summary>
    ''' Success means IsConnected turned False; an exception or a link that is still open gives
    ''' GeneralFailure.
    ''' </summary>
    Public Function DisConnect() As StartResultCode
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
    ''' Configures the device and starts streaming. A failing step returns GeneralFailure and leaves
    ''' _acquiring False, so OnNewData keeps ignoring data. The dividers are derived from the
    ''' channel count before the counter command sends them, and _DataBuffer is sized only after
    ''' SetUpScanList has fixed _channelsEnabled.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Try
            Dim startConfirmed As Boolean = False
            ' Reader and writer positions and wrap counts start at zero, so the first scan lands
            ' at index 0 and CalculateAvailableScans begins in its same-wrap case.
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""
            ResetChannels()

            ' The enabled channels are counted first, so the dividers fit them. DeriveSampleRate
            ' also overwrites _SampleRate.
            _channelsEnabled = ChannelsEnabled
            DeriveSampleRate(_SampleRate)
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            End If
            ' Bytes left from earlier traffic are read and dropped so they aren't taken as replies
            ' to the commands below.
            If CType(_Connection, IConnectionIO).Available > 0 Then 'clear existing Data
                Dim bytesAvailable = CType(_Connection, IConnectionIO).Available
                Dim bytesBuffer(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(bytesBuffer, 0, bytesAvailable)
            End If

            Dim resultCode As Integer = 0
            ' Calibration must succeed before anything else is configured; a -1 ends Start.
            resultCode = GetCalConstants()
            If resultCode < 0 Then
                Return StartResultCode.GeneralFailure
            End If
            resultCode = SetUpScanList()
            If resultCode >= 0 Then
                ' The scan list's own count becomes the stride from here on. It matches the
                ' earlier count unless channels were enabled or disabled in between.
                _channelsEnabled = resultCode
            Else
                Return StartResultCode.GeneralFailure
            End If

            ' Sends the dividers DeriveSampleRate left in _ClockDivider; the rate passed in is not
            ' what goes out.
            resultCode = SetCounterOnDevice(_SampleRate)
            If resultCode < 0 Then
                Return StartResultCode.GeneralFailure
            End If

            ' The buffer holds DEFAULT_DATA_BUFFER_SIZE scans of _channelsEnabled points each. It
            ' is reallocated on every Start, which drops older data.
            Dim arraySize As Integer = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
            ReDim _DataBuffer(arraySize - 1)
            ' After the pause the positions are zeroed again, so nothing written before the start
            ' command counts.
            Thread.Sleep(100)
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0
            ' Each command here is a NUL byte followed by ASCII text. Len equals the byte count
            ' because ASCII encodes one byte per character.
            Dim command = ChrW(0) & "S1"
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            command = "S1"
            Dim buffer1(0) As Byte
            Dim response = ""
            Dim duration As Stopwatch = New Stopwatch
            duration.Start()
            ' Waits up to 10 s for the device to echo S1, and fails without it. A byte that stops
            ' response from being a prefix of "S1" clears what was collected: "x" is dropped, then
            ' "S" and "S1" match.
            While (Not startConfirmed) And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(5)
                If (CType(_Connection, IConnectionIO).Available > 0) Then
                    Dim ch1 As Integer = CType(_Connection, IConnectionIO).Read(buffer1, 0, 1)
                    response = response & System.Text.Encoding.ASCII.GetString(buffer1)
                    If response = command Then
                        startConfirmed = True
                    End If
                    For i As Integer = 0 To Len(response) - 1
                        If response.Substring(0) <> command.Substring(0, Len(response)) Then
                            response = ""
                        End If
                    Next
                End If
            End While
            ' Without the echo the device is left configured, but both flags stay False.
            If Not startConfirmed Then Return StartResultCode.GeneralFailure
            ' Setting _acquiring lets OnNewData pass incoming data to ProcessBinaryData from now
            ' on.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

    ''' <summary>
    ''' Sends the stop command, waits 100 ms, reads and drops whatever has arrived, then clears both
    ''' flags.
    ''' </summary>
    Public Sub [Stop]() Implements IDevice.Stop
        Dim command = ChrW(0) & "T0"
        ' A connection that doesn't implement IConnectionIO throws NotImplementedException before
        ' the flags are cleared, so IsRunning stays True.
        If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            Thread.Sleep(100)
            If CType(_Connection, IConnectionIO).Available > 0 Then 'clear existing Data
                Dim bytesAvailable As Integer = CType(_Connection, IConnectionIO).Available
                Dim bytesBuffer(bytesAvailable) As Byte
                CType(_Connection, IConnectionIO).Read(bytesBuffer, 0, bytesAvailable)
            End If
        Else
            Throw New NotImplementedException
        End If
        _acquiring = False
        _Running = False
    End Sub
#End Region


#Region " Events "
    ''' <summary>
    ''' Runs on the connection's NewData event. Data is decoded only between a confirmed Start and
    ''' Stop; bytes arriving at other times stay in the connection until a flush drops them.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As System.EventArgs)
        If _acquiring Then
            ProcessBinaryData()
        End If
    End Sub
    ''' <summary>
    ''' Passes a gap notice on as this device's Gap event with the same arguments.
    ''' </summary>
    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub
#End Region

    ''' <summary>
    ''' Clears the scan list and zeroes the ring positions, wrap counts and available count of every
    ''' analog and digital channel; channels of any other type are left alone. It returns -1 only if
    ''' one of these steps throws.
    ''' </summary>
    Private Function ResetChannels() As Integer
        Try
            _scanList.Clear()
            For Each channel In _Channels
                If TypeOf (channel) Is DI718BxAnalogVoltageIn Then
                    CType(channel, DI718BxAnalogVoltageIn)._HeadIndex = 0
                    CType(channel, DI718BxAnalogVoltageIn)._TailIndex = 0
                    CType(channel, DI718BxAnalogVoltageIn)._CurrentWrapCount = 0
                    CType(channel, DI718BxAnalogVoltageIn)._PreviousWrapCount = 0
                    CType(channel, DI718BxAnalogVoltageIn)._Available = 0
                ElseIf TypeOf (channel) Is DI718BxDigital Then
                    CType(channel, DI718BxDigital)._HeadIndex = 0
                    CType(channel, DI718BxDigital)._TailIndex = 0
                    CType(channel, DI718BxDigital)._CurrentWrapCount = 0
                    CType(channel, DI718BxDigital)._PreviousWrapCount = 0
                    CType(channel, DI718BxDigital)._Available = 0
                End If
            Next

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

#Region " Device Setup "
    ''' <summary>
    ''' Serial-number query that goes straight to the UsbConnection's SerialPort rather than through
    ''' IConnectionIO, so _Connection must be a UsbConnection or the cast throws.
    ''' </summary>
    Private Function GetSerialNumberOverUsb() As String

        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "N0")
        Dim duration As Stopwatch = New Stopwatch
        duration.Start()
        ' This wait has no time limit: it returns only once at least 6 bytes are buffered.
        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 6
            Thread.Sleep(10)
        End While
        duration.Stop()
        Dim returnData As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
        ' A reply of 12 characters or more yields the 8 characters after the first N0. A shorter
        ' reply, or a Substring that runs past the end, gives an empty string.
        If Len(returnData) >= 12 Then
            Try
                Dim sigindex = returnData.IndexOf("N0")
                returnData = returnData.Substring(sigindex + 2, 8)
            Catch ex As Exception
                returnData = ""
            End Try
        Else
            returnData = ""
        End If
        Return returnData
    End Function
    ''' <summary>
    ''' Flushes stale input, sends the N0 query, and waits for 12 bytes or COMMAND_TIMEOUT,
    ''' whichever comes first. It then takes the 8 bytes after the N0 echo as ASCII. If those 8
    ''' bytes aren't there, GetBytesAfterSignature returns Nothing and GetString throws, and the
    ''' exception reaches the caller.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Try
            Dim bytesAvailable As Integer = CType(_Connection, IConnectionIO).Available

            If bytesAvailable > 0 Then 'clear existing Data
                Dim flushedBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flushedBytes, 0, bytesAvailable)
            End If

            Dim command = ChrW(0) & "N0"
            Dim commandBytes() = System.Text.Encoding.ASCII.GetBytes(command)
            CType(_Connection, IConnectionIO).Write(commandBytes, 0, Len(command))
            Dim watch As Stopwatch = New Stopwatch
            watch.Start()
            ' This waits up to 10 s for at least 12 bytes.
            While CType(_Connection, IConnectionIO).Available < 12 And watch.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            watch.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            Dim bufferBytes(bytesAvailable - 1) As Byte
            CType(_Connection, IConnectionIO).Read(bufferBytes, 0, bytesAvailable)
            'strip header from device return
            Dim dataBytes() = GetBytesAfterSignature(bufferBytes, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)
            command = System.Text.Encoding.ASCII.GetString(dataBytes)
            Return command
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Scans inBuffer for signature and copies length bytes, starting offset bytes past the
    ''' signature's last byte. It returns Nothing when fewer bytes remain or when anything throws.
    ''' For example, for the bytes of "xN0ABCDEFGH" with signature "N0", offset 0 and length 8, the
    ''' match ends at index 2, so the copy starts at 3 and returns "ABCDEFGH".
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(ByVal inBuffer() As Byte, ByVal signature() As Byte, ByVal offset As Integer, ByVal length As Integer) As Byte()
        Try
            Dim InputIndex As Integer = 0
            Dim signatureByte = signature(0)
            Dim signatureFound = False
            Dim returnBuffer(length - 1) As Byte
            For i As Integer = 0 To inBuffer.Count - 1
                If signatureByte = inBuffer(i) Then
                    signatureFound = True
                    InputIndex += 1
                    If InputIndex = signature.Length Then
                        InputIndex = i
                        Exit For
                    Else
                        signatureByte = signature(InputIndex)
                    End If
                Else
                    If signatureFound Then
                        signatureFound = False
                        signatureByte = signature(0)
                    End If
                End If
            Next
            ' On a full match InputIndex holds the position of the signature's last byte, so
            ' adding offset + 1 points just past it.
            InputIndex = (InputIndex + offset + 1)
            If inBuffer.Count >= (InputIndex + length) Then
                Buffer.BlockCopy(inBuffer, InputIndex, returnBuffer, 0, length)
            Else
                returnBuffer = Nothing
            End If
            Return returnBuffer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs DeriveClockDividers, then recomputes the rate from the chosen dividers with the same
    ''' formula and stores it in _SampleRate. For example, 7 channels with 1000 requested give
    ''' dividers 0 and 7, so 14400 / (1 * (7 + 0 + 7)) leaves about 1028.57. Asking for that rate on
    ''' the next Start yields the same dividers.
    ''' </summary>
    Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double
        Try
            DeriveClockDividers(_DesiredSampleRate)
            ' Compute the sample rate actually obtainable.
            _SampleRate = _BaseClockFrequency / ((_ClockDivider(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider(1)))
            ' A result that isn't positive returns -1, though _SampleRate already holds it.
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
    ''' Reads the four gain factors. The E06A4 reply is read and discarded, then the Y0008 reply is
    ''' parsed. Returns 0 on success, or -1 when the reply is shorter than 29 characters or can't be
    ''' parsed.
    ''' </summary>
    Private Function GetCalConstants() As Integer
        Dim bytesAvailable As Integer = CType(_Connection, IConnectionIO).Available
        If bytesAvailable > 0 Then 'clear existing Data
            Dim flushedBytes(bytesAvailable - 1) As Byte
            CType(_Connection, IConnectionIO).Read(flushedBytes, 0, bytesAvailable)
        End If
        Dim command = ChrW(0) & "E06A4"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        Dim watch As Stopwatch = New Stopwatch
        watch.Start()
        While CType(_Connection, IConnectionIO).Available < 5 And watch.ElapsedMilliseconds < COMMAND_TIMEOUT
            Thread.Sleep(10)
        End While
        watch.Stop()
        bytesAvailable = CType(_Connection, IConnectionIO).Available
        If bytesAvailable >= 0 Then
            Dim returnBytes(bytesAvailable - 1) As Byte
            CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
        End If

        command = ChrW(0) & "Y0008"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        ' Start resumes the stopwatch without resetting it, so this wait and the one before share
        ' a single COMMAND_TIMEOUT budget.
        watch.Start()
        While CType(_Connection, IConnectionIO).Available < 29 And watch.ElapsedMilliseconds < COMMAND_TIMEOUT
            Thread.Sleep(10)
        End While
        watch.Stop()
        bytesAvailable = CType(_Connection, IConnectionIO).Available
        If bytesAvailable >= 0 Then
            Dim returnBytes(bytesAvailable - 1) As Byte
            CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
            command = System.Text.Encoding.ASCII.GetString(returnBytes)
        Else
            command = ""
        End If

        ' Skipping the Y0008 echo and the character after it leaves 23 characters: eight two-digit
        ' hex bytes separated by single spaces. Each factor joins a pair with the second byte as
        ' the high byte. For example, "00 80" becomes &H8000 = 32768 and gives 1.0, while "CD 7F"
        ' becomes &H7FCD = 32717 and gives about 0.99844.
        If Len(command) >= 29 Then
            Try
                Dim Signature = command.IndexOf("Y0008")
                Dim stringhex = command.Substring(Signature + 6, 23)
                Dim list() = Split(stringhex, " ")
                command = "&H" & list(1) & list(0)
                _CalConstant(0) = CInt(command) / 32768

                command = "&H" & list(3) & list(2)
                _CalConstant(1) = CInt(command) / 32768

                command = "&H" & list(5) & list(4)
                _CalConstant(2) = CInt(command) / 32768

                command = "&H" & list(7) & list(6)
                _CalConstant(3) = CInt(command) / 32768

            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Calibration query like GetCalConstants, but talking to the UsbConnection's SerialPort
    ''' directly. DiscardInBuffer takes the place of the read-and-drop flush, and _Connection must
    ''' be a UsbConnection or the casts throw.
    ''' </summary>
    Private Function GetCalConstantsOld() As Integer
        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E06A4")
        Dim duration As Stopwatch = New Stopwatch
        duration.Start()
        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
            Thread.Sleep(10)
        End While
        duration.Stop()
        Dim returnData As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "Y0008")

        duration.Start()
        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 29 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
            Thread.Sleep(10)
        End While
        duration.Stop()
        returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        If Len(returnData) >= 29 Then
            Try
                Dim Signature = returnData.IndexOf("Y0008")
                Dim stringhex = returnData.Substring(Signature + 6, 23)
                Dim list() = Split(stringhex, " ")
                returnData = "&H" & list(1) & list(0)
                _CalConstant(0) = CInt(returnData) / 32768

                returnData = "&H" & list(3) & list(2)
                _CalConstant(1) = CInt(returnData) / 32768

                returnData = "&H" & list(5) & list(4)
                _CalConstant(2) = CInt(returnData) / 32768

                returnData = "&H" & list(7) & list(6)
                _CalConstant(2) = CInt(returnData) / 32768

            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sends the scan list and then the channel count, and returns the number of enabled channels
    ''' it listed, which Start uses as the stride; it returns -1 on an exception. The replies to
    ''' both commands are read and dropped.
    ''' </summary>
    Private Function SetUpScanList() As Integer
        Try
            Dim query As String = ""
            _scanList.Clear()

            ' The list is L00, then one four-hex-digit element per enabled channel in _Channels
            ' order, then a NUL. That order is the order points arrive within each scan, and
            ' ProcessBinaryData maps it back through _scanList.
            Dim cmd = ChrW(0) & "L00"
            For Each chan In _Channels
                If chan.Enabled Then
                    _scanList.Add(chan)
                    query = GetScanlistElement(chan)
                    If query.Length > 0 Then
                        If query = "-1" Then
                            Return -1
                        Else
                            cmd = cmd & query
                        End If

                    End If
                End If
            Next
            cmd = cmd & ChrW(0)

            ' send query and read response from device
            Dim bytesAvailable As Integer = CType(_Connection, IConnectionIO).Available

            If bytesAvailable > 0 Then 'clear existing Data
                Dim flushedBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flushedBytes, 0, bytesAvailable)
            End If

            ' A second NUL goes in front, so the bytes sent are two NULs, L00, the elements and a
            ' closing NUL.
            Dim command = ChrW(0) & cmd
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            Dim duration As Stopwatch = New Stopwatch
            duration.Start()
            ' It waits for as many bytes as cmd has characters, minus 2. For example, two channels
            ' make cmd 1 + 3 + 8 + 1 = 13 characters, so 11 bytes are awaited.
            While CType(_Connection, IConnectionIO).Available < (cmd.Count - 2) And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable >= 0 Then
                Dim returnBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
            End If

            ' setup the number of channels
            command = ChrW(0) & "C" & _channelsEnabled.ToString("X2")
            ' The count goes out as two hex digits, for example 17 channels as 11. It is the
            ' _channelsEnabled counted in Start, not _scanList.Count.
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            duration.Restart()
            While CType(_Connection, IConnectionIO).Available < 3 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable >= 0 Then
                Dim returnBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
            End If
            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Scan-list setup like SetUpScanList, but over the UsbConnection's SerialPort directly, so
    ''' _Connection must be a UsbConnection.
    ''' </summary>
    Private Function SetUpScanListOld() As Integer
        Try
            Dim query As String = ""
            _scanList.Clear()
            Dim cmd = ChrW(0) & "L00"
            For Each chan In _Channels
                If chan.Enabled Then
                    _scanList.Add(chan)
                    query = GetScanlistElement(chan)
                    If query.Length > 0 Then
                        If query = "-1" Then
                            Return -1
                        Else
                            cmd = cmd & query
                        End If

                    End If
                End If
            Next
            cmd = cmd & ChrW(0)

            ' send query and read response from device
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & cmd)
            Dim duration As Stopwatch = New Stopwatch
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < (cmd.Count - 2) And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            Dim returnData As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' setup the number of channels
            returnData = ChrW(0) & "C" & _channelsEnabled.ToString("X2")
            duration.Restart()
            CType(_Connection, UsbConnection)._SerialPort.Write(returnData)
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 3 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counter setup over the UsbConnection's SerialPort. It sends E05F2, the per-scan divider, the
    ''' scan divider, E0600 and the per-scan divider again, each divider with a W command as four
    ''' hex digits, and reads and drops each reply. The stopwatch is resumed rather than reset
    ''' between most waits, so those waits share one COMMAND_TIMEOUT budget.
    ''' </summary>
    Private Function SetCounterOnDeviceOld(ByVal _SampleRate As Double) As Integer
        Try
            ' Internal rate generators.
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E05F2")
            Dim duration As Stopwatch = New Stopwatch
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            Dim returnData As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            ' Set up the sample clock. 
            returnData = ChrW(0) & "W" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(returnData)
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' set up the scan clock
            returnData = ChrW(0) & "W" & CInt(_ClockDivider(0)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(returnData)
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E0600")
            duration.Restart()

            ' Internal rate generators.
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            ' Set up the sample clock. 
            returnData = ChrW(0) & "W" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(returnData)
            duration.Start()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            returnData = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Sends the scan divider with the X command, then the per-scan divider with the M command,
    ''' reading and dropping each reply. Returns 0, or -1 if something throws.
    ''' </summary>
    Private Function SetCounterOnDevice(ByVal _SampleRate As Double) As Integer
        Try
            Dim bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable > 0 Then 'clear existing Data
                Dim flushedBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flushedBytes, 0, bytesAvailable)
            End If
            Dim duration As Stopwatch = New Stopwatch
            ' Two hex digits are enough because DeriveClockDividers keeps item 0 within 0 to 255.
            Dim command = ChrW(0) & "X" & CInt(_ClockDivider(0)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            duration.Start()

            While CType(_Connection, IConnectionIO).Available < 3 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable >= 0 Then
                Dim returnBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
            End If

            ' create a rate generator to configure the sampleclock with internal clock at frequency divisor
            command = ChrW(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
            ' Four hex digits are enough because item 1 is clamped to 0 to 32767; for example, 140
            ' goes out as 008C.
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            ' Start resumes the stopwatch, so this wait gets whatever is left of the
            ' COMMAND_TIMEOUT budget after the first.
            duration.Start()

            While CType(_Connection, IConnectionIO).Available < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable >= 0 Then
                Dim returnBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Like SetCounterOnDevice, except that the M command goes straight to the UsbConnection's
    ''' SerialPort, so _Connection must be a UsbConnection. Here the stopwatch is restarted for the
    ''' second wait.
    ''' </summary>
    Private Function SetCounterOnDeviceOverUsb(ByVal _SampleRate As Double) As Integer
        Try
            Dim bytesAvailable As Integer = CType(_Connection, IConnectionIO).Available
            If bytesAvailable > 0 Then 'clear existing Data
                Dim flushedBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(flushedBytes, 0, bytesAvailable)
            End If
            Dim duration As Stopwatch = New Stopwatch
            Dim command = ChrW(0) & "X" & CInt(_ClockDivider(0)).ToString("X2")
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
            duration.Start()

            While CType(_Connection, IConnectionIO).Available < 3 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            bytesAvailable = CType(_Connection, IConnectionIO).Available
            If bytesAvailable >= 0 Then
                Dim returnBytes(bytesAvailable - 1) As Byte
                CType(_Connection, IConnectionIO).Read(returnBytes, 0, bytesAvailable)
                command = System.Text.Encoding.ASCII.GetString(returnBytes)
            Else
                command = ""
            End If
            ' create a rate generator to configure the sampleclock with internal clock at frequency divisor

            command = ChrW(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(command)
            duration.Restart()
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And duration.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            duration.Stop()
            command = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function


#End Region
#Region " Data Aquisition "

    ' Process binary data recieved from the instrument.
    ' The current wrap count is incremented when the head element wraps to the tail element.
    ' Since we concurrently attempt to inc/dec these values, user InterLocked object
    Private Function ProcessBinaryData() As Integer
        ' Decodes every whole scan waiting on the connection into _DataBuffer and into each
        ' channel's own ring. It raises Gap on marker mismatches and NewData when enough scans are
        ' waiting. Returns the number of points decoded, 0 when no whole scan is waiting or no
        ' channel is enabled, and -1 if anything throws, including the NotSupportedException for a
        ' channel of unknown type.
        Try

            Dim returnCount As Integer = 0
            Dim index As Integer = 0
            Dim temp As Integer = 0
            Dim pointIndex As Integer = _headIndex
            Dim dataArgs As New NewDataEventArgs
            Dim gapArgs As New GapEventArgs
            Dim chanNum As Integer = 0

            If _channelsEnabled <= 0 Then
                Return 0
            Else
                ' Each point is two bytes, so only whole scans are taken and a partial scan waits
                ' for the next event. For example, 3 channels and 100 bytes give 16 scans, 48
                ' points and 96 bytes read, leaving 4 bytes.
                Dim scansAvailable As Integer = CType(_Connection, IConnectionIO).Available \ (2 * _channelsEnabled)

                Dim bytesToRead As Integer = scansAvailable * _channelsEnabled
                Dim pointsUntilBufferEnd As Integer = _DataBuffer.Count - _headIndex
                If scansAvailable >= 1 Then
                    SyncLock Me
                        Dim bytesBuffer((2 * bytesToRead) - 1) As Byte
                        CType(_Connection, IConnectionIO).Read(bytesBuffer, 0, 2 * bytesToRead)
                        ' returnCount is the index of the last pair's first byte, 2 * (48 - 1) =
                        ' 94 for 48 points, so the loop visits 0, 2, ..., 94.
                        returnCount = 2 * (bytesToRead - 1)
                        For index = 0 To returnCount Step 2
                            ' The low bit of each pair's first byte is checked against the point's
                            ' place in the scan: the first point must have it 0, every other point
                            ' 1. A mismatch raises Gap with pointIndex, the buffer position, and
                            ' the point is still stored.
                            If pointIndex Mod _channelsEnabled = 0 Then
                                If bytesBuffer(index) Mod 2 = 1 Then
                                    gapArgs.Position = pointIndex
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            Else
                                If bytesBuffer(index) Mod 2 = 0 Then
                                    gapArgs.Position = pointIndex
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            End If
                            ' The scan-list slot gives the channel, and its Number indexes
                            ' _Channels, so Number must equal the channel's position in that list.
                            chanNum = _scanList(pointIndex Mod _channelsEnabled).Number

                            If TypeOf _Channels(chanNum) Is DI718BxAnalogVoltageIn Then
                                Dim analogChan = DirectCast(_Channels(chanNum), DI718BxAnalogVoltageIn)
                                ' Bits 1 to 7 of both bytes form a 14-bit value, with the second
                                ' byte's bits as the high 7. The result is 8192 minus that value,
                                ' scaled by the gain's factor. For example, bytes 00 80 give 8192
                                ' and so 0; 02 00 give 1 and so 8191; FE FE give 16383 and so
                                ' -8191. Each of these stays as is with a factor of 1.0.
                                _DataBuffer(pointIndex) = CShort(CSng(CShort(8192 - ((CShort((bytesBuffer(index + 1) And 254) << 6) Or CShort((bytesBuffer(index) And 254) >> 1)))) * _CalConstant(analogChan._GainIndex)))
                                ' pointIndex \ _channelsEnabled is the scan number, so each
                                ' channel's ring has DEFAULT_DATA_BUFFER_SIZE slots indexed in
                                ' step with _DataBuffer.
                                analogChan._ChannelBuffer(pointIndex \ _channelsEnabled) = _DataBuffer(pointIndex)
                                temp = ((pointIndex \ _channelsEnabled) + 1)
                                If temp >= DEFAULT_DATA_BUFFER_SIZE Then
                                    temp = 0
                                End If
                                ' The channel head moves to the next scan slot, wrapping to 0. If
                                ' it reaches the channel tail, the tail is pushed one slot on, so
                                ' the oldest scan is dropped rather than the ring looking empty.
                                analogChan._HeadIndex = temp
                                If analogChan._TailIndex = analogChan._HeadIndex Then
                                    analogChan._TailIndex += 1
                                    If analogChan._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then analogChan._TailIndex = 0
                                End If
                                ' Moves to the next point. At the buffer end the write position
                                ' wraps to 0, the wrap count grows by one, and every channel gets
                                ' the new count.
                                pointIndex = Interlocked.Increment(pointIndex)
                                If pointIndex >= _DataBuffer.Length Then
                                    pointIndex = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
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

                            ElseIf TypeOf _Channels(chanNum) Is DI718BxDigital Then
                                Dim digitalChan = DirectCast(_Channels(chanNum), DI718BxDigital)
                                ' Digital points keep bits 1 to 7 of the second byte in place and
                                ' take bit 0 from the top bit of the first byte. For example,
                                ' bytes 80 FF give 255 and bytes 00 FE give 254.
                                _DataBuffer(pointIndex) = CInt((bytesBuffer(index + 1) And 254) Or ((bytesBuffer(index) And 128) >> 7))
                                digitalChan._ChannelBuffer(pointIndex \ _channelsEnabled) = _DataBuffer(pointIndex)
                                temp = (pointIndex \ _channelsEnabled) + 1
                                If temp >= DEFAULT_DATA_BUFFER_SIZE Then
                                    temp = 0
                                End If
                                digitalChan._HeadIndex = temp
                                If digitalChan._TailIndex = digitalChan._HeadIndex Then
                                    digitalChan._TailIndex += 1
                                    If digitalChan._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then digitalChan._TailIndex = 0
                                End If
                                pointIndex = Interlocked.Increment(pointIndex)
                                If pointIndex >= _DataBuffer.Length Then
                                    pointIndex = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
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
                                Throw New NotSupportedException
                            End If

                        Next
                        ' The head is saved only after the whole batch, so readers under the same
                        ' lock never see a half-written scan as available.
                        _headIndex = pointIndex

                        ' If the head ends on the reader's tail, the tail moves one point on,
                        ' wrapping at the buffer end.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then _interleavedTailIndex = 0
                        End If
                    End SyncLock

                    'Standard Practice to not call the RaiseEvent within a SyncLock block.
                    SyncLock Me
                        ' The count passed in NewData is taken under the lock. A count of -1 never
                        ' meets a threshold of 0 or more, so no event follows an inconsistent
                        ' count.
                        _availableScans = CalculateAvailableScans()
                    End SyncLock
                    If _availableScans >= _newDataMinimum Then
                        dataArgs.ChannelsEnabled = _channelsEnabled
                        dataArgs.Scans = _availableScans
                        RaiseEvent NewData(Me, dataArgs)
                    End If

                    Return bytesToRead

                End If

                Return 0 'currently no scans ready
            End If

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Turns the head, tail and wrap counts into a number of whole scans waiting, capped at
    ''' DEFAULT_DATA_BUFFER_SIZE; every caller holds SyncLock Me. Returns 0 with no channels
    ''' enabled. Returns -1 when _channelsEnabled is negative, when the reader's wrap count is ahead
    ''' of the writer's, or on an exception.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer
        Try
            If _channelsEnabled = 0 Then Return 0
            If _channelsEnabled < 0 Then
                Return -1
            Else
                ' Select Case tries the cases in order, so equality is checked before the two
                ' less-than cases.
                Select Case _previousWrapCount

                    Case _currentWrapCount
                        ' Same wrap: the points between tail and head, counted in whole scans. For
                        ' example, 4 channels with head 40 and tail 12 give 7. A head behind the
                        ' tail in this case is clamped to 0.
                        Dim returnValue = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                        If returnValue < 0 Then returnValue = 0
                        Return returnValue
                    ' Two or more wraps behind: the writer has gone round the whole buffer past
                    ' the reader's position, so a full buffer of scans counts as waiting.
                    Case Is < _currentWrapCount - 1
                        Dim returnValue = DEFAULT_DATA_BUFFER_SIZE
                        If returnValue < 0 Then returnValue = 0
                        Return returnValue
                    ' One wrap behind: with the head at or past the tail, the buffer is full.
                    ' Otherwise the points from head up to tail are already read and are taken off
                    ' a full buffer. For example, 4 channels with tail 100 and head 20 give
                    ' DEFAULT_DATA_BUFFER_SIZE - 20.
                    Case Is < _currentWrapCount
                        If _headIndex >= _interleavedTailIndex Then
                            Return DEFAULT_DATA_BUFFER_SIZE
                        Else
                            Dim returnValue = DEFAULT_DATA_BUFFER_SIZE - ((_interleavedTailIndex - _headIndex) \ _channelsEnabled)
                            If returnValue < 0 Then returnValue = 0
                            Return returnValue
                        End If
                    Case Else
                        Return -1
                End Select
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Tries scan dividers and, for each one, the nearest per-scan divider. It keeps the pair whose
    ''' rate, base / ((channels + storage + per-scan divider) * (scan divider + 1)), is closest to
    ''' the request, and stores that pair in _ClockDivider. Returns -1 for a negative rate or no
    ''' enabled channels, leaving the dividers as they were.
    ''' </summary>
    Private Function DeriveClockDividers(ByVal _SampleRate As Double) As Integer
        Try
            ' A rate of 0 passes this check. The divider estimate then becomes infinite and its
            ' conversion to Integer throws, so -1 comes back from the Catch.
            If _SampleRate < 0 Or _channelsEnabled < 1 Then Return -1
            Dim scanRateDivider As Integer = 0
            Dim sampleRateDivider As Integer = 0
            Dim desiredScanRate As Double = 0
            ' Starts at the base frequency, so a pair is kept only if its error is below that; if
            ' none is, both dividers end up 0.
            Dim bestScanRateError As Double = _BaseClockFrequency
            Dim bestSampleRateDivider As Integer = 0
            Dim bestScanRateDivider As Integer = 0
            Dim absoluteScanRateError As Double = 0
            Dim actualRate As Double = 0

            ' Used only to choose the search range. With 4 channels, 100 requested and no storage,
            ' it is 14400 / 100 / 4 - 1 = 35.
            desiredScanRate = _BaseClockFrequency / (_SampleRate) / (_channelsEnabled + _StorageEnabled + sampleRateDivider) - 1
            If (_PGHFlag Or (desiredScanRate < 13)) Then

                ' Loop, incrementing the scanRateDivider, to find the best solution.
                For scanRateDivider = 0 To 255

                    ' Compute the sample rate divider for this scan rate divider.
                    sampleRateDivider = Math.Round((_BaseClockFrequency / _SampleRate / (scanRateDivider + 1)) - (_channelsEnabled + _StorageEnabled))
                    ' Each candidate per-scan divider is rounded and clamped to 0 to 32767. For
                    ' example, 4 channels, 100 requested and scan divider 0 give 144 - 4 = 140 and
                    ' a rate of exactly 100, which ends the search at once.
                    If sampleRateDivider > 32767 Then sampleRateDivider = 32767
                    If sampleRateDivider < 0 Then sampleRateDivider = 0

                    ' Compute the sample rate.
                    actualRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + sampleRateDivider) * (scanRateDivider + 1))

                    ' Compare the actual sample rate with the desired sample rate.
                    absoluteScanRateError = Math.Abs(actualRate - (_SampleRate))

                    ' Is this closer to our desired solution?
                    If (absoluteScanRateError < bestScanRateError) Then

                        ' Yes. Save the best rate values.
                        bestScanRateError = absoluteScanRateError
                        ' Only a strictly smaller error replaces the best, so among equal errors
                        ' the smallest scan divider wins. For example, 7 channels at 1000 give
                        ' 1028.57 for both scan dividers 0 and 1, and 0 is kept.
                        bestSampleRateDivider = sampleRateDivider
                        bestScanRateDivider = scanRateDivider
                    End If

                    ' Is the error zero?
                    If (bestScanRateError = 0) Then Exit For
                Next
            Else
                ' Loop, incrementing the scanRateDivider, to find the best solution.
                For scanRateDivider = 13 To 255

                    ' Compute the sample rate divider for this scan rate divider.
                    sampleRateDivider = Math.Round((_BaseClockFrequency / _SampleRate / (scanRateDivider + 1)) - (_channelsEnabled + _StorageEnabled))
                    ' Same search as above but starting from scan divider 13. It is reached only
                    ' when _PGHFlag is False and the estimate is 13 or more.
                    If sampleRateDivider > 32767 Then sampleRateDivider = 32767
                    If sampleRateDivider < 0 Then sampleRateDivider = 0

                    ' Compute the sample rate.
                    actualRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + sampleRateDivider) * (scanRateDivider + 1))

                    ' Compare the actual sample rate with the desired sample rate.
                    absoluteScanRateError = Math.Abs(actualRate - (_SampleRate))

                    ' Is this closer to our desired solution?
                    If (absoluteScanRateError < bestScanRateError) Then

                        ' Yes. Save the best rate values.
                        bestScanRateError = absoluteScanRateError
                        bestSampleRateDivider = sampleRateDivider
                        bestScanRateDivider = scanRateDivider
                    End If

                    ' Is the error zero?
                    If (bestScanRateError = 0) Then Exit For
                Next
            End If

            ' Save clock divider values to class variable
            _ClockDivider(0) = bestScanRateDivider
            ' Both dividers are written together, so _ClockDivider holds a pair from one search.
            _ClockDivider(1) = bestSampleRateDivider
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds one four-hex-digit scan-list element. Analog channels get F000 when differential or
    ''' E000 otherwise, plus the gain index shifted to bits 8 and up and the channel number in the
    ''' low bits; the digital channel is always F010. For example, single-ended channel 5 at gain
    ''' index 2 gives E205. Other channel types, or an exception, give an empty string, which
    ''' SetUpScanList leaves out of the command.
    ''' </summary>
    Private Function GetScanlistElement(ByVal _channel As IChannel) As String
        Try
            Dim elem = 0
            If TypeOf _channel Is DI718BxAnalogVoltageIn Then
                Dim chan = CType(_channel, DI718BxAnalogVoltageIn)
                If chan.InputConfiguration = InputConfiguration.Differential Then
                    elem = &HF000
                Else
                    elem = &HE000
                End If
                elem = elem Or (chan._GainIndex << 8)
                elem = elem Or chan.Number
            ElseIf TypeOf _channel Is DI718BxDigital Then
                elem = &HF010
            Else
                Return ""
            End If
            Return elem.ToString("X4")
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
End Namespace
