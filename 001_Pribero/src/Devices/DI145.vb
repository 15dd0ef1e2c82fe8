' Drives a data acquisition unit with four analog voltage inputs and one digital input over a USB
' serial connection, turning its binary sample stream into ring buffers. Start resets all buffers,
' drains the input, configures the unit with ASCII commands (stop, scan list, binary mode) and
' sets the running flags only once the unit echoes the start command. From then on each NewData
' notification from the connection runs ProcessBinaryData. It decodes whole scans into one
' interleaved buffer and into each channel's own buffer, moves head, tail and wrap counts while
' holding a lock on the device object, and raises Gap and NewData. Consumers read through the
' channels or through GetInterleavedData, and Stop clears the flags before telling the unit to
' stop.
Imports System.IO.Ports
Imports Pribero.Channels
Imports System.Threading

Namespace Devices
    Public Class DI145
        Implements IDevice
#Region " Private Declarations "
        ''' <summary>
        ''' All device I/O goes through this connection; assigning it through the Connection
        ''' property also attaches OnNewData to its NewData event.
        ''' </summary>
        Public WithEvents _Connection As Connections.UsbConnection
        Friend _commandBuffer() As Byte
        Friend Const ModelName As String = "DI-145"
        ''' <summary>
        ''' Five slots: indices 0 to 3 hold the analog inputs numbered 0 to 3, and index 4 holds the
        ''' digital input numbered 8, which ProcessBinaryData maps back to slot 4 by subtracting 4.
        ''' </summary>
        Private _Channels(4) As Channels.IChannel
        Private _SampleRate As Double
        Private _Description As String
        Private _Running As Boolean
        Private _acquiring As Boolean = False
        ''' <summary>
        ''' Interleaved raw samples, one slot per enabled channel per scan; Start sizes it to
        ''' _channelsEnabled times DEFAULT_DATA_BUFFER_SIZE, so sample k belongs to scan k \
        ''' _channelsEnabled.
        ''' </summary>
        Private _DataBuffer() As Int16
        ''' <summary>
        ''' Divides byte counts and buffer indices throughout, so decoding and scan counting return
        ''' 0 while it is 0.
        ''' </summary>
        Friend _channelsEnabled As Integer = 0
        Private _headIndex As Int32 = 0                 'Represents next free buffer slot
        Friend _interleavedTailIndex As Int32 = 0       'Represents buffer slot for next Interleaved Dequeue
        Friend _currentWrapCount As Integer = 0         'Represents buffer wrap condition
        Friend _previousWrapCount As Integer = 0        'Represents last buffer wrap condition
        Friend _availableScans As Integer = 0           'Represents number of interleaved scans remaining in buffer
        ''' <summary>
        ''' Compared with the available scan count before NewData is raised; the default of 0 lets
        ''' every decoded batch raise it.
        ''' </summary>
        Private _newDataMinimum As Integer = 0
        ''' <summary>
        ''' Enabled channels in _Channels order; a channel's position in this list is its sample's
        ''' position within every scan.
        ''' </summary>
        Friend _scanList As List(Of IChannel)
        Private _gainList() As Double
        Private _offsetList() As Double
        Private _asciData As String = ""
        Private _digitalChannelEnabled As Boolean = False
        Private _BaseClockFrequency As Double = 750000
        Private _ClockDivider As List(Of Double)
        ''' <summary>
        ''' Typed references to the same objects held in _Channels, used to push the wrap count to
        ''' every channel without casting.
        ''' </summary>
        Private ch0 As Channels.DI145AnalogVoltageIn
        Private ch1 As Channels.DI145AnalogVoltageIn
        Private ch2 As Channels.DI145AnalogVoltageIn
        Private ch3 As Channels.DI145AnalogVoltageIn
        Private ch8 As Channels.DI145DigitalIn
        Private _serialNumber As String

        Public Sub New()
            ' Assigned through the property rather than the field so the OnNewData handler is
            ' attached.
            Connection = New Connections.UsbConnection(Me.GetType)
            _scanList = New List(Of IChannel)
            Array.Clear(_Channels, 0, _Channels.Count)
            ch0 = New Channels.DI145AnalogVoltageIn(Me)
            ch0._Number = 0
            _Channels(0) = ch0
            ch1 = New Channels.DI145AnalogVoltageIn(Me)
            ch1._Number = 1
            _Channels(1) = ch1
            ch2 = New Channels.DI145AnalogVoltageIn(Me)
            ch2._Number = 2
            _Channels(2) = ch2
            ch3 = New Channels.DI145AnalogVoltageIn(Me)
            ch3._Number = 3
            _Channels(3) = ch3
            ' The digital input keeps number 8 although it sits in slot 4 of _Channels.
            ch8 = New Channels.DI145DigitalIn(Me)
            ch8._Number = 8
            _Channels(4) = ch8
            _SampleRate = 100.0
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0
            _BaseClockFrequency = 750000
            _ClockDivider = New List(Of Double)
            ' With this single divider, 750000 / 7500 = 100, the same as the default sample rate
            ' set above.
            _ClockDivider.Add(7500.0)
            _serialNumber = ""
        End Sub
#End Region

        Public ReadOnly Property Channels() As List(Of Channels.IChannel) Implements IDevice.Channels
            Get
                ' Returns a new list on each call, so adding or removing items leaves the device's
                ' array untouched, while the channel objects themselves are shared.
                Return New List(Of Channels.IChannel)(_Channels)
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

        Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
            Get
                ' The value is cached after the first non-empty read; an empty result leaves the
                ' cache empty, so the next access queries the unit again.
                If _serialNumber = "" Then
                    _serialNumber = GetSerialNumber()
                End If
                Return _serialNumber
            End Get
        End Property

        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
            ' Channel types on this device are fixed, so every request is refused.
            Return False
        End Function

        ''' <summary>
        ''' An exception from the connection and a connect call that leaves IsConnected false both
        ''' come back as GeneralFailure.
        ''' </summary>
        Public Function Connect() As StartResultCode
            Dim result As StartResultCode

            Try
                _Connection.Connect()

                If _Connection.IsConnected Then
                    result = StartResultCode.Success
                Else
                    result = StartResultCode.GeneralFailure
                End If

            Catch ex As Exception
                result = StartResultCode.GeneralFailure
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Same mapping as Connect: success only when IsConnected reads false afterwards,
        ''' GeneralFailure otherwise or on any exception.
        ''' </summary>
        Public Function Disconnect() As StartResultCode
            Dim result As StartResultCode

            Try
                _Connection.Disconnect()

                If Not _Connection.IsConnected Then
                    result = StartResultCode.Success
                Else
                    result = StartResultCode.GeneralFailure
                End If

            Catch ex As Exception
                result = StartResultCode.GeneralFailure
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Order matters: _DataBuffer can only be sized after SetUpScanList has set
        ''' _channelsEnabled, and OnNewData decodes only while _acquiring is true, which is set only
        ''' after the start echo arrives.
        ''' </summary>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim rxChar() As Byte
            Dim retData As String = ""
            Dim acqCommand As String
            Dim status As Boolean = False
            Dim replyTimer As System.Diagnostics.Stopwatch
            Dim channelCount As Integer
            Dim result As String
            Dim sentCommand As String

            'Reset head, tail and RetSamp
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""
            ' Also clears _scanList, which SetUpScanList rebuilds below from the enabled channels.
            ResetChannels()

            'Check and if necessary, connect to the device
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            End If

            ' Bytes left from earlier traffic are read and discarded so they do not mix with later
            ' replies or the start echo; the decoded text goes nowhere.
            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
                result = System.Text.Encoding.ASCII.GetString(retBytes)
            End If

            'Stop the device
            sentCommand = (Chr(0) & "N0")
            ' Command made of a zero byte followed by N0; after 100 ms any reply is read and
            ' discarded below.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(sentCommand), 0, Len(sentCommand))
            System.Threading.Thread.Sleep(100)

            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
                result = System.Text.Encoding.ASCII.GetString(retBytes)
            End If

            channelCount = SetUpScanList()
            ' A count of 0, or the -1 that SetUpScanList returns on an exception, leaves
            ' _channelsEnabled at its previous value.
            If channelCount > 0 Then
                _channelsEnabled = channelCount
            End If

            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
                result = System.Text.Encoding.ASCII.GetString(retBytes)
            End If

            ' For example, 2 enabled channels give 2 * DEFAULT_DATA_BUFFER_SIZE slots, indexed 0
            ' to 2 * DEFAULT_DATA_BUFFER_SIZE - 1.
            ReDim _DataBuffer((_channelsEnabled * DEFAULT_DATA_BUFFER_SIZE) - 1) ' New data buffer
            System.Threading.Thread.Sleep(100)
            ' Sets each analog channel's slope and offset from its input range before any sample
            ' is decoded.
            channelCount = CalculateCalConstants(_scanList)

            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
                result = System.Text.Encoding.ASCII.GetString(retBytes)
            End If

            'Start Binary Send
            sentCommand = "bin" & ControlChars.Cr
            ' The binary-mode command is written twice, each time followed by 100 ms, and the
            ' replies are drained afterwards.
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(sentCommand), 0, Len(sentCommand))
            System.Threading.Thread.Sleep(100)

            sentCommand = "bin" & ControlChars.Cr
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(sentCommand), 0, Len(sentCommand))
            System.Threading.Thread.Sleep(100)

            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
                result = System.Text.Encoding.ASCII.GetString(retBytes)
            End If

            ' Indices are zeroed again just before the start command so the first decoded sample
            ' lands in slot 0.
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            'Start the device
            acqCommand = ("start" & ControlChars.Cr)
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(acqCommand), 0, Len(acqCommand))
            ReDim rxChar(0)
            retData = ""

            replyTimer = New System.Diagnostics.Stopwatch()
            replyTimer.Start()

            ' Waits up to 10 s for the unit to echo "start" plus carriage return exactly. Bytes are
            ' read one at a time, and the partial echo is cleared whenever it stops being a prefix
            ' of the command. Without the echo the start has failed.
            While Not status And replyTimer.ElapsedMilliseconds < COMMAND_TIMEOUT
                ' Sleeping 5 ms per pass keeps the poll from spinning; only one byte is taken per
                ' pass, so the echo is compared as it grows.
                System.Threading.Thread.Sleep(5)

                If _Connection.Available > 0 Then
                    Dim numRead As Integer
                    numRead = _Connection.Read(rxChar, 0, 1)
                    retData = retData & System.Text.Encoding.ASCII.GetString(rxChar)

                    If retData = acqCommand Then
                        status = True
                    End If

                    For I As Integer = 0 To Len(retData) - 1
                        If retData.Substring(0) <> acqCommand.Substring(0, Len(retData)) Then
                            retData = ""
                        End If
                    Next

                End If
            End While
            ' On timeout the running flags are left unchanged and the caller only receives
            ' GeneralFailure.
            If Not status Then Return StartResultCode.GeneralFailure

            _acquiring = True
            _Running = True
            Return StartResultCode.Success
        End Function

        Public Sub [Stop]() Implements IDevice.[Stop]
            Dim acqCommand As String

            ' Flags are cleared before the stop command goes out, so OnNewData stops decoding at
            ' once; any reply after 100 ms is read and thrown away.
            _acquiring = False
            _Running = False
            acqCommand = (Chr(0) & "S0")
            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(acqCommand), 0, Len(acqCommand))
            System.Threading.Thread.Sleep(100)
            If _Connection.Available > 0 Then
                Dim retBytes() As Byte
                Dim n As Integer
                Dim byteCount As Integer

                byteCount = _Connection.Available
                ReDim retBytes(byteCount - 1)
                n = _Connection.Read(retBytes, 0, byteCount)
            End If

        End Sub

        ''' <summary>
        ''' Fills buffer from offset with scans values per enabled channel in interleaved order,
        ''' e.g. channels A and B with scans 3 give A0 B0 A1 B1 A2 B2 in six slots and return 3; any
        ''' exception, such as a buffer too short, returns -1.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
            Try
                Dim bufferIndex As Integer = offset

                Dim channel As Channels.IIn
                Dim channelDataQueue As Queue(Of Int16)
                Dim bufferAdv As Integer

                Dim scansAvailable As Integer = 0

                'Create channel data buffers
                Dim channelData As New List(Of Queue(Of Int16))
                Dim chan As Integer

                For Each channel In Me.Channels
                    If channel.Enabled Then
                        ' Wait for enough Data to fill the requested interleaved array
                        While scansAvailable < scans
                            scansAvailable = channel.Available
                        End While

                        ' GetData copies samples from the channel's own buffer into this array,
                        ' which then seeds a queue that is dequeued in order below.
                        Dim bulkData(scans) As Int16
                        channel.GetData(bulkData, 0, scans)
                        channelDataQueue = New Queue(Of Int16)(bulkData)
                        channelData.Add(channelDataQueue)
                    End If
                Next

                'Build interleaved data output
                For bufferAdv = 0 To scans - 1
                    ' Queues were added in Me.Channels order, skipping disabled channels, so index
                    ' chan picks the chan-th enabled channel.
                    For chan = 0 To _channelsEnabled - 1
                        buffer.SetValue(channelData.Item(chan).Dequeue, bufferIndex)
                        bufferIndex += 1
                    Next
                Next

                'Return number of scans returned
                Return bufferAdv
            Catch ex As Exception
                Return -1
            End Try
        End Function


        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Public Property Connection() As Connections.IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As Connections.IConnection)
                ' DirectCast throws InvalidCastException for any connection that is not a
                ' UsbConnection; the handler is attached on every assignment.
                _Connection = DirectCast(value, Connections.UsbConnection)
                AddHandler _Connection.NewData, AddressOf OnNewData
            End Set
        End Property

        ''' <summary>
        ''' When data is detected this is the mininum number of samples that must be available to buffer
        ''' before the NewData event is fire specifying that the data is ready to be fetched. This value can be
        ''' changed to fine tune data acquisition based on sampling rate, channels used and demands on the processor
        ''' </summary>
        Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(ByVal value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        Public ReadOnly Property NumberOfScansAvailable() As Integer
            Get
                ' Takes the same lock as ProcessBinaryData, so head, tail and wrap counts are read
                ' as one consistent set.
                SyncLock Me
                    Return CalculateAvailableScans()
                End SyncLock
            End Get
        End Property

#Region "Private Functions"
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            ' Data arriving while not acquiring is not decoded here and stays in the connection's
            ' input.
            If _acquiring Then
                Dim processed As Integer

                ' Pauses 10 ms, then decodes whatever whole scans are waiting in the connection.
                Thread.Sleep(10)
                processed = ProcessBinaryData()
            End If
        End Sub
        Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

        ' Reset the channel buffers: head index, tail index, wrap counts and available
        ' samples of each channel are set back to zero.
        Private Function ResetChannels() As Integer
            Try
                Dim channel As Channels.IChannel

                _scanList.Clear()
                For Each channel In _Channels
                    ' Only the two channel types of this device have their indices reset; any
                    ' other type in _Channels is passed over.
                    If TypeOf channel Is Channels.DI145AnalogVoltageIn Then
                        DirectCast(channel, Channels.DI145AnalogVoltageIn)._headIndex = 0
                        DirectCast(channel, Channels.DI145AnalogVoltageIn)._tailIndex = 0
                        DirectCast(channel, Channels.DI145AnalogVoltageIn)._currentWrapCount = 0
                        DirectCast(channel, Channels.DI145AnalogVoltageIn)._previousWrapCount = 0
                        DirectCast(channel, Channels.DI145AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf channel Is Channels.DI145DigitalIn Then
                        DirectCast(channel, Channels.DI145DigitalIn)._headIndex = 0
                        DirectCast(channel, Channels.DI145DigitalIn)._tailIndex = 0
                        DirectCast(channel, Channels.DI145DigitalIn)._currentWrapCount = 0
                        DirectCast(channel, Channels.DI145DigitalIn)._previousWrapCount = 0
                        DirectCast(channel, Channels.DI145DigitalIn)._Available = 0
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
        'Create _scanList with the scan order
        Private Function SetUpScanList() As Integer
            Try
                Dim channel As Channels.IChannel
                Dim chancount As Integer
                Dim cmdSetSlist As String
                Dim retData As String

                'Clear Scan list 
                _scanList.Clear()
                chancount = 0
                Dim i = 0

                ' Enables the selected channels by sending an slist command
                For Each channel In _Channels

                    If TypeOf channel Is Channels.DI145AnalogVoltageIn Then
                        If channel.Enabled Then
                            _scanList.Add(channel)
                            ' Sends scan position then channel number, e.g. with channels 1 and 8
                            ' enabled the unit receives slist 0 1 and slist 1 8, each ended by a
                            ' carriage return.
                            cmdSetSlist = (("slist " & i) + (" " & (channel.Number & ControlChars.Cr)))
                            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdSetSlist), 0, Len(cmdSetSlist))
                            i += 1
                            ' Each slist command is followed by 100 ms and a read that discards
                            ' whatever reply has arrived.
                            System.Threading.Thread.Sleep(100)

                            If _Connection.Available > 0 Then
                                Dim retBytes() As Byte
                                Dim numRead As Integer

                                ReDim retBytes(_Connection.Available)
                                numRead = _Connection.Read(retBytes, 0, _Connection.Available)
                                retData = System.Text.Encoding.ASCII.GetString(retBytes)
                            End If
                            chancount += 1
                        End If
                    ElseIf TypeOf channel Is Channels.DI145DigitalIn Then
                        If channel.Enabled Then
                            _scanList.Add(channel)
                            cmdSetSlist = (("slist " & i) + (" " & (channel.Number & ControlChars.Cr)))
                            _Connection.Write(System.Text.Encoding.ASCII.GetBytes(cmdSetSlist), 0, Len(cmdSetSlist))
                            i += 1
                            System.Threading.Thread.Sleep(100)

                            If _Connection.Available > 0 Then
                                Dim retBytes() As Byte
                                Dim numRead As Integer

                                ReDim retBytes(_Connection.Available)
                                numRead = _Connection.Read(retBytes, 0, _Connection.Available)
                                retData = System.Text.Encoding.ASCII.GetString(retBytes)
                            End If
                            chancount += 1
                        End If
                    End If
                Next
                ' Returns the number of enabled channels, 0 if none, or -1 if any write or read
                ' throws.
                Return _scanList.Count
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Returns the last computed scan count without decoding anything.
        ''' </summary>
        Private Function ProcessAscData() As Integer
            Return _availableScans
        End Function

        Private Function ProcessBinaryData() As Integer
            Dim e As New NewDataEventArgs()
            Dim g As New GapEventArgs()
            Dim bytesAvailable As Integer         'How many bytes available through read
            Dim bytesRemaining As Integer         'Used for buffer fill to end of buffer
            Dim bytesBuffered As Integer
            Dim dataScansAvailable As Integer
            Dim channelNum As Integer = 0
            Dim dataIndex As Integer
            Dim rxBytes() As Byte
            Dim i As Integer = 0

            If _channelsEnabled > 0 Then
                ' Only whole scans are taken, two bytes per sample: with 3 channels and 13 bytes
                ' waiting, 13 \ 6 = 2 scans are read as 12 bytes and the last byte waits for the
                ' next call.
                dataScansAvailable = _Connection.Available \ (2 * _channelsEnabled)
            Else
                Return 0
            End If

            ' bytesBuffered counts samples (scans times channels); the number of bytes read is
            ' twice this.
            bytesBuffered = dataScansAvailable * _channelsEnabled
            bytesRemaining = _DataBuffer.Count - _headIndex

            dataIndex = _headIndex
            channelNum = 0
            bytesAvailable = 0

            Try
                If dataScansAvailable >= 1 Then
                    ' The lock covers the read and every index update, matching the lock in
                    ' NumberOfScansAvailable and the second lock below.
                    SyncLock Me      ' Place lock around acquire data and increasing head variable
                        ReDim rxBytes(2 * bytesBuffered - 1)
                        _Connection.Read(rxBytes, 0, 2 * bytesBuffered)

                        ' i points at the first byte of each two-byte sample, and i + 1 is its
                        ' second byte.
                        For i = 0 To (bytesBuffered - 1) * 2 Step 2
                            ' The low bit of the first byte marks scan position: it must be 0 for
                            ' the first channel of a scan and 1 for every other one; a mismatch
                            ' raises Gap with the interleaved index, e.g. with 2 channels an odd
                            ' first byte at index 4 reports Position 4.
                            If dataIndex Mod _channelsEnabled = 0 Then
                                If rxBytes(i) Mod 2 = 1 Then

                                    g.Position = dataIndex
                                    RaiseEvent Gap(Me, g)
                                End If
                            Else
                                If rxBytes(i) Mod 2 = 0 Then

                                    g.Position = dataIndex
                                    RaiseEvent Gap(Me, g)
                                End If
                            End If

                            ' Channel number for this position in the scan; number 8 becomes slot
                            ' 4, while numbers 0 to 3 keep their own slot.
                            channelNum = _scanList(dataIndex Mod _channelsEnabled).Number

                            If channelNum > 7 Then
                                channelNum -= 4
                            End If

                            If TypeOf _Channels(channelNum) Is Channels.DI145AnalogVoltageIn Then
                                ' Combines bits from both bytes, subtracts 2048, then copies the
                                ' result into the channel's own buffer at scan index dataIndex \
                                ' _channelsEnabled.
                                _DataBuffer(dataIndex) = CType(((rxBytes(i + 1) And 254) << 4) Or ((rxBytes(i) >> 3) And 31), Int16) - 2048
                                DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._channelBuffer(dataIndex \ _channelsEnabled) = _DataBuffer(dataIndex)
                                ' Adjust the head index for the current channel buffer
                                Dim iHead As Integer = ((dataIndex \ _channelsEnabled) + 1)
                                If iHead >= DEFAULT_DATA_BUFFER_SIZE Then
                                    iHead = 0
                                End If
                                DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._headIndex = iHead

                                ' Advance the channel tail when it has been reached by the head
                                If DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._tailIndex = DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._headIndex Then
                                    ' Pushing the tail forward means a reader a full buffer behind
                                    ' loses its oldest sample instead of halting the writer.
                                    DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        DirectCast(_Channels(channelNum), Channels.DI145AnalogVoltageIn)._tailIndex = 0
                                    End If
                                End If

                                ' Advance the data index
                                dataIndex = Interlocked.Increment(dataIndex)
                                ' Wrapping the interleaved index increments the device wrap count
                                ' and copies it to all five channels.
                                If dataIndex >= _DataBuffer.Length Then
                                    dataIndex = 0
                                    _currentWrapCount = (Interlocked.Increment(_currentWrapCount))
                                    ' Update each channel with the current Wrap count
                                    Interlocked.Exchange(ch0._currentWrapCount, _currentWrapCount)
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf _Channels(channelNum) Is Channels.DI145DigitalIn Then
                                ' Bits 1 to 4 of the second byte plus bit 7 of the first byte
                                ' moved to bit 0, e.g. a second byte of 30 and a first byte of 128
                                ' give 30 Or 1 = 31.
                                _DataBuffer(dataIndex) = CType(rxBytes(i + 1) And 30 Or (rxBytes(i) And 128) >> 7, Int16)
                                DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._channelBuffer(dataIndex \ _channelsEnabled) = _DataBuffer(dataIndex)
                                ' Same head and tail rule as the analog branch, with the wrap
                                ' written as Mod instead of a compare.
                                DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._headIndex = ((dataIndex \ _channelsEnabled) + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                                If DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._tailIndex = DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._headIndex Then
                                    DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._tailIndex += 1
                                    If DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        DirectCast(_Channels(channelNum), Channels.DI145DigitalIn)._tailIndex = 0
                                    End If

                                End If
                                dataIndex += 1
                                If dataIndex >= _DataBuffer.Length Then
                                    dataIndex = 0
                                    _currentWrapCount += 1
                                    ch0._currentWrapCount = _currentWrapCount
                                    ch1._currentWrapCount = _currentWrapCount
                                    ch2._currentWrapCount = _currentWrapCount
                                    ch3._currentWrapCount = _currentWrapCount
                                    ch8._currentWrapCount = _currentWrapCount
                                End If
                            Else
                                ' A scan-list entry that maps to neither channel type throws; the
                                ' Catch below turns it into -1, and the lock is released on the
                                ' way out.
                                Throw New NotImplementedException()
                            End If
                        Next
                        ' Publishes the new interleaved head only after the whole batch is
                        ' written; dataIndex was already wrapped inside the loop.
                        _headIndex = dataIndex
                        If dataIndex >= _DataBuffer.Length Then
                            dataIndex = 0
                            _currentWrapCount += 1
                            ch0._currentWrapCount = _currentWrapCount
                            ch1._currentWrapCount = _currentWrapCount
                            ch2._currentWrapCount = _currentWrapCount
                            ch3._currentWrapCount = _currentWrapCount
                            ch8._currentWrapCount = _currentWrapCount
                        End If

                        ' If the head has caught the interleaved tail, the tail moves one slot
                        ' forward and wraps at the buffer length.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1

                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If
                    End SyncLock

                    SyncLock Me
                        ' The count is taken under the lock, but NewData is raised after the lock
                        ' is released, so handlers run without holding it.
                        _availableScans = CalculateAvailableScans()
                    End SyncLock
                    ' With the default minimum of 0, every batch holding at least one whole scan
                    ' raises NewData.
                    If _availableScans >= _newDataMinimum Then
                        e.ChannelsEnabled = _channelsEnabled
                        e.Scans = _availableScans
                        RaiseEvent NewData(Me, e)
                    End If
                    ' Returns the number of samples decoded, 0 when no whole scan was waiting, or
                    ' -1 on any exception.
                    Return bytesBuffered
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Function


        'Calculate number of scans available from the tail to the head for 
        'interleaved data.  This should be called within a SyncLock to ensure
        'that _headIndex, _interleavedTailIndex and _currentWrapCount are
        'not modified while the calculations are being made.
        Friend Function CalculateAvailableScans() As Integer
            Try
                Dim available As Integer
                Dim partialScans As Integer

                If _channelsEnabled = 0 Then
                    Return 0
                ElseIf _channelsEnabled < 0 Then
                    Return -1
                End If

                Select Case _previousWrapCount
                    Case _currentWrapCount
                        ' Same wrap count: whole scans between tail and head, e.g. head 10, tail 4
                        ' and 2 channels give (10 - 4) \ 2 = 3; a negative difference is reported
                        ' as 0.
                        partialScans = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                        If partialScans < 0 Then partialScans = 0
                        Return partialScans

                    ' Previous wrap count more than one behind the current one: a full
                    ' DEFAULT_DATA_BUFFER_SIZE is reported.
                    Case Is < _currentWrapCount - 1
                        available = DEFAULT_DATA_BUFFER_SIZE
                        If available < 0 Then available = 0
                        Return available

                    ' Exactly one wrap behind: head at or past tail reports a full buffer,
                    ' otherwise DEFAULT_DATA_BUFFER_SIZE less (tail - head) \ channels, since \
                    ' binds before minus; e.g. tail 10, head 4 and 2 channels give
                    ' DEFAULT_DATA_BUFFER_SIZE - 3.
                    Case Is < _currentWrapCount
                        If _headIndex >= _interleavedTailIndex Then
                            Return DEFAULT_DATA_BUFFER_SIZE
                        Else
                            partialScans = DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ _channelsEnabled
                            If partialScans < 0 Then partialScans = 0
                            Return partialScans
                        End If
                End Select
                ' Reached when _previousWrapCount is ahead of _currentWrapCount, so no case
                ' matched.
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ' Calculates the slope and offset of each analog channel in the scan list
        ' from its input range.
        Private Function CalculateCalConstants(ByVal scanList As List(Of IChannel)) As Integer
            Dim iChan As Integer = 0
            Dim channel As IChannel
            Dim rangeMax As Double
            Dim rangeMin As Double
            Dim channelSlope As Double
            Dim channelOffset As Double

            For Each channel In scanList
                If GetType(Channels.IAnalogVoltage).IsAssignableFrom(channel.GetType) Then
                    ' Calculate the slopes of the analog channels
                    rangeMax = DirectCast(channel, Channels.DI145AnalogVoltageIn).InputRange.Maximum
                    rangeMin = DirectCast(channel, Channels.DI145AnalogVoltageIn).InputRange.Minimum
                    ' Spreads the range over 4096 counts, e.g. a range of -10 to 10 gives 20 /
                    ' 4096, about 0.00488 per count; the offset stays 0.
                    channelSlope = ((rangeMax - rangeMin) / 4096)
                    channelOffset = 0.0

                    ' Set the slope and offset
                    DirectCast(channel, Channels.DI145AnalogVoltageIn)._slope = channelSlope
                    DirectCast(channel, Channels.DI145AnalogVoltageIn)._offset = channelOffset

                End If

            Next

            Return iChan

        End Function

        ' Read the serial number of the connected DI-145 device
        Private Function GetSerialNumber() As String
            ' Works on the serial port directly, and discards stale input first so the reply
            ' starts with the echoed command.
            _Connection._SerialPort.DiscardInBuffer()
            _Connection._SerialPort.Write("info 6" & ControlChars.Cr)
            ' Wait until the reply has arrived
            Dim replyTimer As New System.Diagnostics.Stopwatch()
            replyTimer.Start()
            ' Waits up to 10 s for at least 12 bytes; ReadExisting then takes whatever has arrived
            ' by then.
            While _Connection._SerialPort.BytesToRead < 12 And replyTimer.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            replyTimer.Stop()

            Dim dataIn As String = _Connection._SerialPort.ReadExisting

            ' Replies shorter than 18 characters give an empty serial number, which the
            ' SerialNumber property treats as not yet read.
            If Len(dataIn) >= 18 Then
                Try
                    Dim infoIndex As Integer = dataIn.IndexOf("info 6")
                    ' Takes the 8 characters that start 7 past the echoed command, skipping the
                    ' echo and one following character; a reply too short for that throws and
                    ' yields an empty string.
                    dataIn = dataIn.Substring(infoIndex + 7, 8)
                Catch ex As Exception
                    dataIn = ""
                End Try
            Else
                dataIn = ""
            End If
            Return dataIn

        End Function

#End Region
    End Class


End Namespace
