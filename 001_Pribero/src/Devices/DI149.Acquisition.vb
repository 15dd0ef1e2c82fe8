' Runs acquisition for the DI-149 over its USB connection. Start resets the ring buffers, sends
' the scan list, rate and binary-mode commands, and waits for the device to echo "start" before it
' sets the acquiring flag. While that flag is set, each NewData event from the connection reaches
' OnNewData, which hands the bytes to ProcessBinaryData. That method splits whole scans into one
' interleaved Int16 ring (_DataBuffer) and into each channel's own ring, raises Gap on sync-bit
' mismatches, and raises NewData once enough scans are waiting. Callers pull readings with
' GetInterleavedData or through the channels, and Stop clears the flag before telling the device
' to halt. ProcessBinaryData and NumberOfScansAvailable both take SyncLock Me, so a scan count is
' not taken while the indices are being moved.
Imports System.Threading
Imports Pribero.Connections
Imports Pribero.Channels
Imports System.ComponentModel

Namespace Devices

        Partial Public Class DI149

#Region "Constants and Declarations"

                '--- Events ---

                Public Event NewData As NewDataEventHandler Implements IDevice.NewData
                ''' <summary>
                ''' Raised with Position set to the interleaved buffer index whose sync bit is wrong
                ''' in binary mode, or to the line index of a malformed line in text mode; OnGap
                ''' re-raises it with the device as sender.
                ''' </summary>
                Public Event Gap As GapEventHandler Implements IDevice.Gap

#End Region

#Region "Properties and Methods"

                ''' <summary>
                ''' Builds a new list from the 12-slot _Channels array on each call. Adding or
                ''' removing items therefore leaves the device's channel set unchanged, but the
                ''' channel objects themselves are shared. Index n holds channel number n.
                ''' </summary>
                Public ReadOnly Property Channels() As System.Collections.Generic.List(Of Pribero.Channels.IChannel) Implements IDevice.Channels
                        Get
                                Dim list As New List(Of IChannel)(Me._Channels)
                                Return list
                        End Get
                End Property

                ''' <summary>
                ''' Set to True only at the end of a Start that received its echo, and cleared by
                ''' Stop. A Start that times out leaves the previous value.
                ''' </summary>
                Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
                        Get
                                Return Me._Running
                        End Get
                End Property

                ''' <summary>
                ''' Holds 750000, the same figure that Start and DeriveSampleRate divide by a sample
                ''' rate to get the device counter.
                ''' </summary>
                Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
                        Get
                                Return _BaseClockFrequency
                        End Get
                End Property

                ''' <summary>
                ''' Returns a copy, so callers cannot change the divider list held by the device.
                ''' </summary>
                Public ReadOnly Property BurstRateDivider() As List(Of Double) Implements IDevice.BurstRateDivider
                        Get
                                Return New List(Of Double)(_ClockDivider)
                        End Get
                End Property

                ''' <summary>
                ''' Cached serial number. The empty string marks "not read yet".
                ''' </summary>
                Private _serialNumber As String
                Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
                        Get
                                ' Read lazily on first access. GetSerialNumber returns "" on a
                                ' timeout or a short reply, so a failed read is tried again on the
                                ' next access instead of being cached.
                                If _serialNumber = "" Then
                                        _serialNumber = GetSerialNumber()
                                End If

                                Return _serialNumber
                        End Get
                End Property

                ''' <summary>
                ''' The setter casts to UsbConnection, so any other IConnection implementation
                ''' throws InvalidCastException here.
                ''' </summary>
                Public Property Connection() As IConnection Implements IDevice.Connection
                        Get
                                Return Me._Connection
                        End Get
                        Set(ByVal value As Connections.IConnection)

                                Me._Connection = CType(value, UsbConnection)

                                ' OnNewData is attached here, also for the connection the
                                ' constructor makes, so every connection given to the device is decoded.
                                AddHandler Me._Connection.NewData, AddressOf OnNewData

                        End Set
                End Property

                ''' <summary>
                ''' Controls the number of scans required to raise and event and is used to optimize cpu performance
                ''' </summary>
                ''' <remarks></remarks>
                Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
                        Get
                                ' Threshold that ProcessBinaryData compares with the available
                                ' scan count after each batch. With the default of 0, each batch
                                ' that yields a non-negative count raises NewData.
                                Return _newDataMinimum
                        End Get
                        Set(ByVal value As Integer)
                                _newDataMinimum = value
                        End Set
                End Property

                ''' <summary>
                ''' Takes the same lock ProcessBinaryData holds while it moves the head, tail and
                ''' wrap count, so the count reflects a finished batch.
                ''' </summary>
                Public ReadOnly Property NumberOfScansAvailable() As Integer
                        Get
                                Dim result As Integer
                                SyncLock Me
                                        result = Me.CalculateAvailableScans()
                                End SyncLock
                                Return result
                        End Get
                End Property

                ''' <summary>
                ''' Channel types are fixed by the constructor, so this returns False without
                ''' changing anything.
                ''' </summary>
                Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType

                        Return False

                End Function

                ''' <summary>
                ''' Connects the devide to the Host
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Function Connect() As StartResultCode

                        ' Opens the link and reads the serial number before checking IsConnected.
                        ' An exception from either step is turned into GeneralFailure instead of
                        ' reaching the caller.
                        Try
                                Me._Connection.Connect()
                                Me._serialNumber = GetSerialNumber()
                                If Me._Connection.IsConnected Then Return StartResultCode.Success
                                Return StartResultCode.GeneralFailure
                        Catch ex As System.Exception
                                Return StartResultCode.GeneralFailure
                        End Try

                End Function

                ''' <summary>
                ''' Disconnects the device from the host
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Function DisConnect() As StartResultCode

                        ' Success requires IsConnected to read False after the call. Any exception
                        ' is reported as GeneralFailure.
                        Try
                                Me._Connection.DisConnect()
                                If Me._Connection.IsConnected = False Then Return StartResultCode.Success
                                Return StartResultCode.GeneralFailure
                        Catch ex As System.Exception
                                Return StartResultCode.GeneralFailure
                        End Try

                End Function

                ''' <summary>
                ''' Starts the device converting voltage to binary and sending it to the Host for processing
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Function Start() As StartResultCode Implements IDevice.Start

                        Dim command As String
                        Dim bytesRead As Integer
                        Dim readBuffer As Byte()
                        Dim timer As Stopwatch
                        Dim receiveString As String
                        Dim promptReceived As Boolean = False
                        Dim resultCode As Integer
                        Dim frequency As Double

                        ' Ring state is zeroed first so availability counts start from an empty
                        ' buffer. _asciData is cleared so text left from an earlier run is not
                        ' joined to new lines.
                        Me._headIndex = 0
                        Me._interleavedTailIndex = 0
                        Me._availableScans = 0
                        Me._previousWrapCount = 0
                        Me._currentWrapCount = 0
                        Me._asciData = ""

                        ' ResetChannels also empties _scanList, which SetUpScanList rebuilds
                        ' below.
                        ResetChannels()

                        ' Counts the enabled channels into _channelsEnabled and sets
                        ' _channelCounter from the device-level _SampleRate. With the default of
                        ' 100 the counter is 750000 / 100 = 7500.
                        frequency = DeriveSampleRate(Me._SampleRate)

                        ' Opens the link directly when needed. Unlike DI149.Connect, this path
                        ' does not refresh the serial number.
                        If Me._Connection.IsConnected = False Then
                                Me._Connection.Connect()
                        End If

                        ' Sends one slist command per enabled input channel and returns how many
                        ' entries it listed. A positive result replaces the count from
                        ' DeriveChannelCounter, which also counted any enabled channel type that
                        ' is not put in the scan list.
                        resultCode = SetUpScanList()

                        If resultCode > 0 Then Me._channelsEnabled = resultCode

                        ' The rate actually sent is derived from channel 0's SampleRate, not from
                        ' _SampleRate. A channel rate of 100 gives 7500 and the command "srate
                        ' 7500" plus CR. The Double quotient is rounded when it is assigned to the
                        ' Integer field.
                        Me._channelCounter = 750000 / Me.Channels(0).SampleRate
                        Dim sRate As String = "srate " & Me._channelCounter & Chr(13)
                        Dim sRateBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(sRate)

                        ' Len gives the byte count because ASCII encodes one byte per character.
                        Me._Connection.Write(sRateBuffer, 0, Len(sRate))
                        Thread.Sleep(100)

                        ' After the 100 ms pause, any reply is read and discarded so it is not
                        ' later taken for sample bytes or for the start echo.
                        If Me._Connection.Available > 0 Then
                                Dim aval As Integer = Me._Connection.Available
                                Dim readBytes As Integer
                                Dim buffAvail As Byte() = New Byte(0 To aval - 1) {}
                                readBytes = Me._Connection.Read(buffAvail, 0, aval)
                                Dim str As String = System.Text.Encoding.ASCII.GetString(buffAvail)
                        End If

                        ' set up data buffer size for fastest sample rate
                        Me._DataBuffer = New Int16(Me._channelsEnabled * DEFAULT_DATA_BUFFER_SIZE - 1) {}
                        ' The buffer just allocated holds _channelsEnabled *
                        ' DEFAULT_DATA_BUFFER_SIZE readings, so each channel's scan index,
                        ' bufferIndex \ _channelsEnabled, stays below DEFAULT_DATA_BUFFER_SIZE.
                        ' The pause lets late replies arrive before they are drained.
                        Thread.Sleep(100)
                        ' Only sets per-channel slopes on the host side and sends nothing. It
                        ' walks _scanList, so only channels that were just listed receive slopes.
                        resultCode = CalculateCalConstants(Me._scanList)
                        If Me._Connection.Available > 0 Then
                                Dim aval As Integer = Me._Connection.Available
                                Dim readBytes As Integer
                                Dim buffAvail As Byte() = New Byte(0 To aval - 1) {}
                                readBytes = Me._Connection.Read(buffAvail, 0, aval)
                                Dim str As String = System.Text.Encoding.ASCII.GetString(buffAvail)
                        End If
                        ' "bin" plus CR switches the stream to two-byte binary readings, the
                        ' format that ProcessBinaryData decodes. Its reply is drained like the
                        ' others.
                        sRate = "bin" & Chr(13)
                        Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(sRate), 0, Len(sRate))
                        Thread.Sleep(100)
                        If Me._Connection.Available > 0 Then
                                Dim aval As Integer = Me._Connection.Available
                                Dim readBytes As Integer
                                Dim buffAvail As Byte() = New Byte(0 To aval - 1) {}
                                readBytes = Me._Connection.Read(buffAvail, 0, aval)
                                Dim str As String = System.Text.Encoding.ASCII.GetString(buffAvail)
                        End If

                        ' Ring positions are zeroed again right before "start", so the first
                        ' streamed scan lands at index 0 of every buffer.
                        Me._headIndex = 0
                        Me._interleavedTailIndex = 0
                        Me._currentWrapCount = 0
                        Me._availableScans = 0

                        command = "start" & Chr(13)
                        Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))

                        ' A one-byte buffer makes each Read take a single byte, so the loop stops
                        ' at the echo's last byte.
                        ReDim readBuffer(0)
                        receiveString = ""

                        timer = New Stopwatch
                        timer.Start()

                        ' Start waits up to 10 s for the full echo of "start" plus the carriage
                        ' return, and fails without it. Bytes are read one at a time so no
                        ' streamed reading is consumed with the echo.
                        While (promptReceived = False) And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                                ' Polls every 5 ms until the echo completes or COMMAND_TIMEOUT
                                ' elapses.
                                Thread.Sleep(5)
                                If Me._Connection.Available > 0 Then
                                        bytesRead = Me._Connection.Read(readBuffer, 0, 1)
                                        receiveString = receiveString & System.Text.Encoding.ASCII.GetString(readBuffer)

                                        ' The string equals the command only once the whole echo,
                                        ' carriage return included, has arrived.
                                        If receiveString = command Then
                                                promptReceived = True
                                        End If

                                        ' Any received text that is not a prefix of the command is
                                        ' cleared, so stray bytes restart the match. For example,
                                        ' "x" is dropped, then "s", "st" and so on build up to the
                                        ' full echo.
                                        For index As Integer = 0 To Len(receiveString) - 1
                                                If receiveString.Substring(0) <> command.Substring(0, Len(receiveString)) Then
                                                        receiveString = ""
                                                End If
                                        Next
                                End If
                        End While
                        ' On failure _acquiring stays False, so OnNewData ignores whatever the
                        ' device streams afterwards.
                        If Not promptReceived Then Return StartResultCode.GeneralFailure

                        ' _acquiring is set only after the echo is consumed, so OnNewData never
                        ' decodes echo text as samples. Bytes already queued after the echo wait
                        ' for the next NewData event.
                        Me._acquiring = True
                        Me._Running = True

                        Return StartResultCode.Success

                End Function

                ''' <summary>
                ''' Stops the device from converting voltage to binary and ends the data handling
                ''' </summary>
                ''' <remarks></remarks>
                Public Sub [Stop]() Implements IDevice.Stop

                        Dim command As String

                        ' The flags are cleared before the halt command, so OnNewData stops
                        ' decoding while the device finishes. Readings still arriving are not
                        ' stored.
                        Me._acquiring = False
                        Me._Running = False
                        ' The stop command is a NUL byte followed by "S0", written as raw ASCII
                        ' bytes.
                        command = Chr(0) & "S0"
                        Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
                        Thread.Sleep(100)
                        ' Whatever arrived during the 100 ms wait is read and discarded so it does
                        ' not prefix the next run's replies or echo.
                        If Me._Connection.Available > 0 Then
                                Dim aval As Integer = Me._Connection.Available
                                Dim buffAvail As Byte() = New Byte(0 To aval) {}
                                Me._Connection.Read(buffAvail, 0, aval)
                        End If

                End Sub

#End Region

#Region "User-defined Methods"
                ''' <summary>
                ''' Returns a full set of scans to the calling application with 1 reading for each channel enabled on the device.
                ''' </summary>
                ''' <typeparam name="T"></typeparam>
                ''' <param name="buffer"></param>
                ''' <param name="offset"></param>
                ''' <param name="scans"></param>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
                        Dim queueUnderflow As Boolean
                        Dim indexWrapCounter As Integer
                        Dim retrievedScans As Integer
                        Dim rowCounter As Integer
                        Dim availableScans As Integer
                        Dim activeChannel As Integer
                        Dim activeChannelIndex As Integer
                        Dim currentNumber As Integer
                        Dim numberOfChannelsEnabled As Integer
                        Dim enabledChannels As IIn
                        Dim resultBuffer As Queue(Of Int16)
                        Dim rawDataBuffers As List(Of Queue(Of Int16))
                        Dim rawBuffer() As Int16
                        Dim index As Integer

                        Try
                                indexWrapCounter = 0
                                ' Only index, offset and rawDataBuffers feed the result. The other
                                ' counters are set but not read further on.
                                retrievedScans = scans
                                rowCounter = 0
                                availableScans = 0
                                activeChannel = 0
                                queueUnderflow = False
                                activeChannelIndex = 0
                                currentNumber = 0
                                numberOfChannelsEnabled = 0
                                ' One queue per enabled input channel, kept in Channels order.
                                ' That order decides each reading's position within an output
                                ' scan.
                                rawDataBuffers = New List(Of Queue(Of Int16))

                                ' OfType keeps only channels implementing IIn, and the Enabled
                                ' check then skips disabled ones.
                                For Each enabledChannels In Me.Channels.OfType(Of IIn)()
                                        If enabledChannels.Enabled = True Then

                                                'make sure all enabled channels have at least required scans
                                                While availableScans < scans
                                                        availableScans = enabledChannels.Available
                                                End While

                                                'Now read in the data
                                                ReDim rawBuffer(scans)
                                                ' Copies up to scans readings from the channel's
                                                ' ring into rawBuffer. The queue is built from the
                                                ' whole array.
                                                enabledChannels.GetData(rawBuffer, 0, scans)
                                                resultBuffer = New Queue(Of Int16)(rawBuffer)
                                                rawDataBuffers.Add(resultBuffer)
                                        End If
                                Next

                                ' Interleaves scan by scan. With 2 channels, 3 scans and offset 0,
                                ' buffer receives a0, b0, a1, b1, a2, b2, and offset ends at 6.
                                For index = 0 To (scans - 1) Step 1
                                        For channelIndex As Integer = 0 To (_channelsEnabled - 1) Step 1
                                                ' SetValue stores the dequeued Int16 into the T
                                                ' array. If the array cannot hold that value,
                                                ' SetValue throws and the catch returns -1.
                                                buffer.SetValue(rawDataBuffers(channelIndex).Dequeue, offset)
                                                offset += 1
                                        Next
                                Next

                                ' After the loop, index equals scans. When scans is 0 the loop
                                ' does not run and index stays 0.
                                Return index

                        Catch ex As Exception
                                ' Any exception gives -1. For example, if fewer queues were built
                                ' than _channelsEnabled, the list index throws.
                                Return -1
                        End Try

                End Function

#End Region

#Region "Event Threads"

                Public Property Description() As String
                        Get

                                ' Plain text label stored on the device. Nothing in acquisition
                                ' reads it.
                                Return Me._Description

                        End Get
                        Set(ByVal value As String)
                                Me._Description = value
                        End Set
                End Property


                ''' <summary>
                ''' Event that fires when new data arrives on the USB port from the host. Processes interleaved binary data
                ''' while the device is acquiring.
                ''' </summary>
                ''' <param name="sender"></param>
                ''' <param name="e"></param>
                ''' <remarks></remarks>
                Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As System.EventArgs)

                        ' Runs on the thread that raises the connection's NewData. Outside the
                        ' window between Start's echo and Stop, bytes are left unread in the
                        ' connection.
                        If Me._acquiring = True Then

                                ' process data here
                                Me.ProcessBinaryData()

                        End If

                End Sub
                Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
                        ' Re-raises a gap with this device as sender instead of the original
                        ' sender.
                        RaiseEvent Gap(Me, e)
                End Sub

#End Region

#Region "Helper methods"

                ''' <summary>
                ''' Retrieves a sample rate derived from the selected freq by establishing the channel counter reset rate.
                ''' </summary>
                ''' <param name="_SampleRate"></param>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function DeriveSampleRate(ByVal _SampleRate As Double) As Double

                        Dim deviceSampleRate As Double

                        ' DeriveChannelCounter also refreshes _channelsEnabled as a side effect. A
                        ' requested 330 gives a counter of 2273, so the rate returned is 750000 /
                        ' 2273, about 329.96.
                        _channelCounter = DeriveChannelCounter(_SampleRate)
                        ' When no channel is enabled the counter is 0, and the floating-point
                        ' division returns positive infinity instead of throwing.
                        deviceSampleRate = 750000 / _channelCounter
                        Return deviceSampleRate

                End Function

                ''' <summary>
                ''' Retrieves a channel counter rate - in essence creates a sample rate derived from the device burst mode clock.
                ''' </summary>
                ''' <param name="_SampleRate"></param>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function DeriveChannelCounter(ByVal _SampleRate As Double) As Integer

                        Dim baseClock As Double

                        ' Counts every enabled channel in all 12 slots, the digital output
                        ' included.
                        Me._channelsEnabled = 0
                        baseClock = 0

                        For Each channel As IChannel In Me._Channels
                                If channel.Enabled = True Then Me._channelsEnabled += 1
                        Next

                        If Me._channelsEnabled > 0 Then
                                ' Math.Round uses round-half-to-even by default. For example,
                                ' 750000 / 330 = 2272.73 rounds to 2273.
                                Me._channelCounter = Math.Round(750000 / _SampleRate)
                        Else
                                ' With no channels enabled the counter is 0, which callers see as
                                ' an infinite derived rate.
                                Me._channelCounter = 0
                        End If

                        Return Me._channelCounter

                End Function

                ''' <summary>
                ''' reset all channels before starting device
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function ResetChannels() As Integer

                        Dim result As Integer

                        Try
                                ' The scan list is emptied here as well as in SetUpScanList, so a
                                ' failed setup leaves no stale entries.
                                Me._scanList.Clear()
                                result = 0
                                For Each channel As IChannel In Me._Channels

                                        ' Each of the four input types has its head, tail, wrap
                                        ' counts and available count zeroed. Other channel types,
                                        ' such as the digital output, are left alone.
                                        If TypeOf channel Is DI149AnalogVoltageIn Then
                                                Dim analogChannel As DI149AnalogVoltageIn = DirectCast(channel, DI149AnalogVoltageIn)
                                                analogChannel._headIndex = 0
                                                analogChannel._tailIndex = 0
                                                analogChannel._currentWrapCount = 0
                                                analogChannel._previousWrapCount = 0
                                                analogChannel._Available = 0

                                        ElseIf TypeOf channel Is DI149DigitalIn Then
                                                Dim digitalChannel As DI149DigitalIn = DirectCast(channel, DI149DigitalIn)
                                                digitalChannel._headIndex = 0
                                                digitalChannel._tailIndex = 0
                                                digitalChannel._currentWrapCount = 0
                                                digitalChannel._previousWrapCount = 0
                                                digitalChannel._Available = 0

                                        ElseIf TypeOf channel Is DI149FrequencyIn Then
                                                Dim frequencyChannel As DI149FrequencyIn = DirectCast(channel, DI149FrequencyIn)
                                                frequencyChannel._headIndex = 0
                                                frequencyChannel._tailIndex = 0
                                                frequencyChannel._currentWrapCount = 0
                                                frequencyChannel._previousWrapCount = 0
                                                frequencyChannel._Available = 0


                                        ElseIf TypeOf channel Is DI149CounterIn Then
                                                Dim counterChannel As DI149CounterIn = DirectCast(channel, DI149CounterIn)
                                                counterChannel._headIndex = 0
                                                counterChannel._tailIndex = 0
                                                counterChannel._currentWrapCount = 0
                                                counterChannel._previousWrapCount = 0
                                                counterChannel._Available = 0

                                        End If
                                Next

                                ' Returns 0 on success. -1 means an exception stopped the reset
                                ' partway, possibly after some channels were already cleared.
                                Return 0

                        Catch ex As Exception
                                Return -1
                        End Try

                End Function

                ''' <summary>
                ''' Sets up the scan list on the DI149 and returns the number of channels added to the list for data acquisition.
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function SetUpScanList() As Integer

                        ' Scan-list position decides where a channel's reading sits within each
                        ' binary scan, so the list must be rebuilt in full before streaming.
                        Me._scanList.Clear() ' clear the scanList before creating a new list
                        Dim newSlist As String
                        Dim readBytes As Integer              ' temp number of bytes read 
                        Dim buffAvail As Byte()               ' buffer for data read from Pribero
                        Dim count As Integer = 0              ' returned channel count
                        Dim ResultCode As Integer             ' add params together
                        Dim str As String                     ' data read from Pribero
                        Dim cnt As Integer = 0                ' returned slist pointer which increments for each channel added to slist (ANALOG first)
                        ' Walks _Channels in slot order, so analog channels 0–7 come first, then
                        ' digital in, frequency and counter. ProcessBinaryData maps reading slot n
                        ' back through _scanList(n).
                        For Each channel As Pribero.Channels.IChannel In Me._Channels
                                ' set up ANALOG input channels here if they are enabled
                                If TypeOf channel Is DI149AnalogVoltageIn Then
                                        If channel.Enabled Then
                                                ' need to create unique slist, add channel to scan list,  write it to the Pribero, then read back from Pribero to confirm
                                                Me._scanList.Add(channel)    'add channel to scanList
                                                ' Command format is "slist", the list position, then
                                                ' the channel number, ending with CR. The second
                                                ' enabled channel numbered 3 gives "slist 1 3".
                                                newSlist = "slist " & cnt & " " & channel.Number & Chr(13)
                                                Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(newSlist), 0, Len(newSlist))
                                                cnt += 1
                                                ' After 100 ms any reply is read into a local buffer
                                                ' and discarded. No reply is checked, so a rejected
                                                ' entry still counts.
                                                Thread.Sleep(100)
                                                If Me._Connection.Available > 0 Then
                                                        buffAvail = New Byte(0 To Me._Connection.Available) {}
                                                        readBytes = Me._Connection.Read(buffAvail, 0, Me._Connection.Available)
                                                        str = System.Text.Encoding.ASCII.GetString(buffAvail)
                                                End If
                                                count += 1
                                        End If
                                ElseIf TypeOf channel Is DI149DigitalIn Then
                                        If channel.Enabled Then
                                                ' need to create unique slist, add channel to scan list,  write it to the Pribero, then read back from Pribero to confirm
                                                Me._scanList.Add(channel)    'add channel to scanList
                                                newSlist = "slist " & cnt & " " & channel.Number & Chr(13)
                                                Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(newSlist), 0, Len(newSlist))
                                                cnt += 1
                                                Thread.Sleep(100)
                                                If Me._Connection.Available > 0 Then
                                                        buffAvail = New Byte(0 To Me._Connection.Available) {}
                                                        readBytes = Me._Connection.Read(buffAvail, 0, Me._Connection.Available)
                                                        str = System.Text.Encoding.ASCII.GetString(buffAvail)
                                                End If
                                                count += 1
                                        End If
                                ElseIf TypeOf channel Is DI149FrequencyIn Then

                                        Dim FrequencyChan As DI149FrequencyIn = DirectCast(channel, DI149FrequencyIn)
                                        If channel.Enabled Then
                                                ' need to create unique slist, add channel to scan list,  write it to the Pribero, then read back from Pribero to confirm
                                                Me._scanList.Add(channel)    'add channel to scanList
                                                ' The frequency entry packs the gain index above the
                                                ' channel number. Gain index 2 with channel 9 gives
                                                ' (2 << 8) + 9 = 521, sent as "slist k 521".
                                                ResultCode = FrequencyChan._gainIndex
                                                ResultCode = (ResultCode << 8) + FrequencyChan.Number
                                                newSlist = "slist " & cnt & " " & ResultCode & Chr(13)
                                                cnt += 1
                                                Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(newSlist), 0, Len(newSlist))
                                                Thread.Sleep(100)
                                                If Me._Connection.Available > 0 Then
                                                        buffAvail = New Byte(0 To Me._Connection.Available) {}
                                                        readBytes = Me._Connection.Read(buffAvail, 0, Me._Connection.Available)
                                                        str = System.Text.Encoding.ASCII.GetString(buffAvail)
                                                End If
                                                count += 1
                                        End If
                                ElseIf TypeOf channel Is DI149CounterIn Then
                                        If channel.Enabled Then
                                                ' need to create unique slist, add channel to scan list,  write it to the Pribero, then read back from Pribero to confirm
                                                Me._scanList.Add(channel)    'add channel to scanList
                                                newSlist = "slist " & cnt & " " & channel.Number & Chr(13)
                                                Me._Connection.Write(System.Text.Encoding.ASCII.GetBytes(newSlist), 0, Len(newSlist))
                                                cnt += 1
                                                Thread.Sleep(100)
                                                If Me._Connection.Available > 0 Then
                                                        buffAvail = New Byte(0 To Me._Connection.Available) {}
                                                        readBytes = Me._Connection.Read(buffAvail, 0, Me._Connection.Available)
                                                        str = System.Text.Encoding.ASCII.GetString(buffAvail)
                                                End If
                                                count += 1
                                        End If

                                End If
                        Next

                        ' Equals count, since an entry is added to the list exactly when count is
                        ' incremented.
                        Return Me._scanList.Count

                End Function


                ''' <summary>
                ''' V1.1. Takes the available data from the USB buffer. Each channel is parsed as data arrives.
                ''' Returns the maximum number of scans to the calling application for the channels that are enabled
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function ProcessAscData() As Integer

                        Dim bytesToRead As Integer
                        Dim receiveBuffer As Byte()
                        Dim str() As String
                        Dim MaxScansAvailable As Integer
                        Dim scanData As String
                        Dim scanCount As Integer
                        Dim newAscData As NewDataEventArgs = New NewDataEventArgs
                        Dim gapInfo As GapEventArgs = New GapEventArgs

                        ' Takes everything the connection holds and appends it to the unfinished
                        ' text from the last call.
                        bytesToRead = Me._Connection.Available                       ' number of bytes are available to read from the Pribero
                        ReDim receiveBuffer(0 To bytesToRead - 1)                           ' receiveBuffer size is set to the max number of bytes available from Pribero
                        Me._Connection.Read(receiveBuffer, 0, bytesToRead)           ' entire buffer is read and available from Pribero
                        Me._asciData = Me._asciData & System.Text.Encoding.ASCII.GetString(receiveBuffer)    ' add newly read data to previously read data

                        ' Ascii data is terminated with a CR i.e. &H0D followed by a line feed &H0A
                        'This must allow for finding Chr(13) only
                        str = Split(Me._asciData, Chr(13))
                        ' VB Split returns at least one element, so there is one more piece than
                        ' there are complete CR-terminated lines. The test below therefore always
                        ' passes.
                        MaxScansAvailable = str.Count - 1

                        If MaxScansAvailable >= 0 Then
                                For scanCount = 0 To (MaxScansAvailable - 1)
                                        scanData = str(scanCount)
                                        ' A complete line starting with "sc" has its first three
                                        ' characters (the "sc" and the following separator)
                                        ' removed and is queued. For example, "sc 12,34" becomes
                                        ' "12,34". Any other line raises Gap with its line index.
                                        If Left(scanData, 2) = "sc" Then
                                                scanData = scanData.Substring(3, Len(scanData) - 3)
                                                _dataQueue.Enqueue(scanData)
                                        Else
                                                ' there is an error in this data - gap
                                                gapInfo.Position = scanCount
                                                RaiseEvent Gap(Me, gapInfo)
                                        End If
                                Next scanCount

                                ' the last element contains either no data or a fractional scan, find out which 
                                scanData = str(scanCount)
                                ' The trailing piece holds data that has no CR yet. If it starts
                                ' with "sc", it is kept in _asciData to be completed on the next
                                ' call.
                                If Left(scanData, 2) = "sc" Then
                                        If Right(scanData, 1) = Chr(13) Then
                                                ' take of the SC and the CR for use in the queue, strip off the SC, keep the CR
                                                scanData = scanData.Substring(3, Len(scanData) - 3)
                                                _dataQueue.Enqueue(scanData)
                                        Else
                                                _asciData = scanData
                                        End If
                                End If

                                ' get the number of available scans
                                Me._availableScans = _dataQueue.Count

                        End If

                        'Ready to summarize events
                        If _dataQueue.Count >= Me._newDataMinimum Then
                                ' The event reports the enabled channel count and how many parsed
                                ' lines are queued.
                                newAscData.ChannelsEnabled = Me._channelsEnabled
                                newAscData.Scans = Me._availableScans
                                RaiseEvent NewData(Me, newAscData)
                        End If


                        ' Returns the queued line count, which is refreshed only when pieces were
                        ' split.
                        Return Me._availableScans

                End Function

                ''' <summary>
                ''' Takes the available binary data from the USB buffer and stores each reading in the buffer of its channel.
                ''' Returns the number of readings processed.
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function ProcessBinaryData() As Integer

                        Dim channelNumber As Integer
                        Dim newBinaryData As NewDataEventArgs = New NewDataEventArgs
                        Dim gapInfo As GapEventArgs = New GapEventArgs

                        ' With no enabled channels there is no scan size, so nothing is read and 0
                        ' is returned.
                        If Me._channelsEnabled <= 0 Then Return 0

                        Dim spaceToEnd As Integer
                        Dim readingsToRead As Integer
                        ' Only whole scans are read. With 3 channels and 20 bytes available, 20 \
                        ' 6 = 3 scans, or 9 readings and 18 bytes. The other 2 bytes stay in the
                        ' connection for the next event.
                        Dim scansToRead As Integer = Me._Connection.Available \ (2 * Me._channelsEnabled)
                        readingsToRead = scansToRead * Me._channelsEnabled
                        spaceToEnd = Me._DataBuffer.Count - Me._headIndex
                        Dim byteIndex As Integer = 0
                        Dim bufferIndex As Integer
                        ' Writing continues from where the previous batch left the interleaved
                        ' head.
                        bufferIndex = Me._headIndex
                        channelNumber = 0
                        Dim rawBytes As Byte()
                        Dim channelHead As Integer

                        Try
                                If scansToRead >= 1 Then
                                        ' Holding the lock while the buffers and indices change
                                        ' keeps NumberOfScansAvailable from seeing half-updated
                                        ' state.
                                        SyncLock Me
                                                ReDim rawBytes(2 * readingsToRead - 1)
                                                Me._Connection.Read(rawBytes, 0, 2 * readingsToRead)
                                                ' Runs readingsToRead times. byteIndex points at
                                                ' each reading's low byte, and byteIndex + 1 at its
                                                ' high byte.
                                                For byteIndex = 0 To (readingsToRead - 1) * 2 Step 2
                                                        ' the first reading of a scan has its sync bit cleared, all others have it set
                                                        If bufferIndex Mod Me._channelsEnabled = 0 Then
                                                                If rawBytes(byteIndex) Mod 2 = 1 Then
                                                                        ' A mismatched reading is still decoded and stored.
                                                                        ' The gap only marks its interleaved position.
                                                                        gapInfo.Position = bufferIndex
                                                                        RaiseEvent Gap(Me, gapInfo)
                                                                End If
                                                        Else
                                                                If rawBytes(byteIndex) Mod 2 = 0 Then
                                                                        gapInfo.Position = bufferIndex
                                                                        RaiseEvent Gap(Me, gapInfo)
                                                                End If
                                                        End If

                                                        ' The slot within the scan selects the scan-list
                                                        ' entry, whose number indexes _Channels because slot
                                                        ' n holds channel n. With 3 channels, bufferIndex 7
                                                        ' is slot 1 of scan 2.
                                                        channelNumber = Me._scanList(bufferIndex Mod Me._channelsEnabled).Number

                                                        If TypeOf Me._Channels(channelNumber) Is DI149AnalogVoltageIn Then
                                                                ' Analog value: bits 1–7 of the high byte become
                                                                ' bits 5–11 and bits 3–7 of the low byte become bits
                                                                ' 0–4, then 2048 is subtracted. High 128 and low 0
                                                                ' give 2048 - 2048 = 0; high 254 and low 248 give
                                                                ' 4095 - 2048 = 2047.
                                                                Me._DataBuffer(bufferIndex) = CShort((((CInt(rawBytes(byteIndex + 1)) And 254) << 4) Or ((rawBytes(byteIndex) >> 3) And 31)) - 2048)
                                                                ' A channel's own buffer is indexed by scan number,
                                                                ' so its readings sit contiguously in scan order.
                                                                CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._channelBuffer(bufferIndex \ Me._channelsEnabled) = Me._DataBuffer(bufferIndex)
                                                                ' The head points one past the scan just written and
                                                                ' wraps to 0 at DEFAULT_DATA_BUFFER_SIZE.
                                                                channelHead = bufferIndex \ Me._channelsEnabled + 1
                                                                If channelHead >= DEFAULT_DATA_BUFFER_SIZE Then channelHead = 0
                                                                CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._headIndex = channelHead
                                                                ' When the head lands on the tail, the tail moves
                                                                ' one place. The ring stays marked full and the
                                                                ' oldest reading is dropped.
                                                                If CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._tailIndex = CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._headIndex Then
                                                                        CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._tailIndex += 1
                                                                        If CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                                                                CType(Me._Channels(channelNumber), DI149AnalogVoltageIn)._tailIndex = 0
                                                                        End If
                                                                End If
                                                                bufferIndex += 1
                                                                ' When the interleaved index passes the end of
                                                                ' _DataBuffer it returns to 0 and the device wrap
                                                                ' count rises. CalculateAvailableScans relies on
                                                                ' that count.
                                                                If bufferIndex >= Me._DataBuffer.Length Then
                                                                        bufferIndex = 0
                                                                        Me._currentWrapCount += 1
                                                                        ' The new wrap count is copied into each input
                                                                        ' channel object so their counts follow the
                                                                        ' device's.
                                                                        ch0._currentWrapCount = Me._currentWrapCount
                                                                        ch1._currentWrapCount = Me._currentWrapCount
                                                                        ch2._currentWrapCount = Me._currentWrapCount
                                                                        ch3._currentWrapCount = Me._currentWrapCount
                                                                        ch4._currentWrapCount = Me._currentWrapCount
                                                                        ch5._currentWrapCount = Me._currentWrapCount
                                                                        ch6._currentWrapCount = Me._currentWrapCount
                                                                        ch7._currentWrapCount = Me._currentWrapCount
                                                                        ch8._currentWrapCount = Me._currentWrapCount
                                                                        ch9._currentWrapCount = Me._currentWrapCount
                                                                        ch10._currentWrapCount = Me._currentWrapCount
                                                                End If

                                                        ElseIf TypeOf Me._Channels(channelNumber) Is DI149DigitalIn Then
                                                                ' Digital value: bits 1–3 of the high byte combined
                                                                ' with bit 7 of the low byte as bit 0, giving 0..15.
                                                                ' High 14 and low 128 give 14 Or 1 = 15.
                                                                Me._DataBuffer(bufferIndex) = CShort((CInt(rawBytes(byteIndex + 1)) And 14) Or ((CInt(rawBytes(byteIndex)) And 128) >> 7))
                                                                CType(Me._Channels(channelNumber), DI149DigitalIn)._channelBuffer(bufferIndex \ Me._channelsEnabled) = Me._DataBuffer(bufferIndex)
                                                                ' Same head rule as the analog case, written with
                                                                ' Mod.
                                                                CType(Me._Channels(channelNumber), DI149DigitalIn)._headIndex = (bufferIndex \ Me._channelsEnabled + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                                                                If CType(Me._Channels(channelNumber), DI149DigitalIn)._tailIndex = CType(Me._Channels(channelNumber), DI149DigitalIn)._headIndex Then
                                                                        CType(Me._Channels(channelNumber), DI149DigitalIn)._tailIndex += 1
                                                                        If CType(Me._Channels(channelNumber), DI149DigitalIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                                                                CType(Me._Channels(channelNumber), DI149DigitalIn)._tailIndex = 0
                                                                        End If
                                                                End If
                                                                bufferIndex += 1
                                                                If bufferIndex >= Me._DataBuffer.Length Then
                                                                        bufferIndex = 0
                                                                        Me._currentWrapCount += 1
                                                                        ch0._currentWrapCount = Me._currentWrapCount
                                                                        ch1._currentWrapCount = Me._currentWrapCount
                                                                        ch2._currentWrapCount = Me._currentWrapCount
                                                                        ch3._currentWrapCount = Me._currentWrapCount
                                                                        ch4._currentWrapCount = Me._currentWrapCount
                                                                        ch5._currentWrapCount = Me._currentWrapCount
                                                                        ch6._currentWrapCount = Me._currentWrapCount
                                                                        ch7._currentWrapCount = Me._currentWrapCount
                                                                        ch8._currentWrapCount = Me._currentWrapCount
                                                                        ch9._currentWrapCount = Me._currentWrapCount
                                                                        ch10._currentWrapCount = Me._currentWrapCount
                                                                End If

                                                        ElseIf TypeOf Me._Channels(channelNumber) Is DI149CounterIn Then
                                                                ' Counter value: bits 1–7 of the high byte become
                                                                ' bits 7–13 and bits 1–7 of the low byte become bits
                                                                ' 0–6, giving 0..16383. High 254 and low 254 give
                                                                ' 16256 Or 127 = 16383.
                                                                Me._DataBuffer(bufferIndex) = CShort(((CInt(rawBytes(byteIndex + 1)) And 254) << 6) Or ((rawBytes(byteIndex) >> 1) And 127))
                                                                CType(Me._Channels(channelNumber), DI149CounterIn)._channelBuffer(bufferIndex \ Me._channelsEnabled) = Me._DataBuffer(bufferIndex)
                                                                CType(Me._Channels(channelNumber), DI149CounterIn)._headIndex = (bufferIndex \ Me._channelsEnabled + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                                                                If CType(Me._Channels(channelNumber), DI149CounterIn)._tailIndex = CType(Me._Channels(channelNumber), DI149CounterIn)._headIndex Then
                                                                        CType(Me._Channels(channelNumber), DI149CounterIn)._tailIndex += 1
                                                                        If CType(Me._Channels(channelNumber), DI149CounterIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                                                                CType(Me._Channels(channelNumber), DI149CounterIn)._tailIndex = 0
                                                                        End If
                                                                End If
                                                                bufferIndex += 1
                                                                If bufferIndex >= Me._DataBuffer.Length Then
                                                                        bufferIndex = 0
                                                                        Me._currentWrapCount += 1
                                                                        ch0._currentWrapCount = Me._currentWrapCount
                                                                        ch1._currentWrapCount = Me._currentWrapCount
                                                                        ch2._currentWrapCount = Me._currentWrapCount
                                                                        ch3._currentWrapCount = Me._currentWrapCount
                                                                        ch4._currentWrapCount = Me._currentWrapCount
                                                                        ch5._currentWrapCount = Me._currentWrapCount
                                                                        ch6._currentWrapCount = Me._currentWrapCount
                                                                        ch7._currentWrapCount = Me._currentWrapCount
                                                                        ch8._currentWrapCount = Me._currentWrapCount
                                                                        ch9._currentWrapCount = Me._currentWrapCount
                                                                        ch10._currentWrapCount = Me._currentWrapCount
                                                                End If

                                                        ElseIf TypeOf Me._Channels(channelNumber) Is DI149FrequencyIn Then
                                                                ' Frequency readings use the same 14-bit layout as
                                                                ' the counter, matching the /16384 slope in
                                                                ' CalculateCalConstants.
                                                                Me._DataBuffer(bufferIndex) = CShort(((CInt(rawBytes(byteIndex + 1)) And 254) << 6) Or ((rawBytes(byteIndex) >> 1) And 127))
                                                                CType(Me._Channels(channelNumber), DI149FrequencyIn)._channelBuffer(bufferIndex \ Me._channelsEnabled) = Me._DataBuffer(bufferIndex)
                                                                CType(Me._Channels(channelNumber), DI149FrequencyIn)._headIndex = (bufferIndex \ Me._channelsEnabled + 1) Mod DEFAULT_DATA_BUFFER_SIZE
                                                                If CType(Me._Channels(channelNumber), DI149FrequencyIn)._tailIndex = CType(Me._Channels(channelNumber), DI149FrequencyIn)._headIndex Then
                                                                        CType(Me._Channels(channelNumber), DI149FrequencyIn)._tailIndex += 1
                                                                        If CType(Me._Channels(channelNumber), DI149FrequencyIn)._tailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                                                                CType(Me._Channels(channelNumber), DI149FrequencyIn)._tailIndex = 0
                                                                        End If
                                                                End If
                                                                bufferIndex += 1
                                                                If bufferIndex >= Me._DataBuffer.Length Then
                                                                        bufferIndex = 0
                                                                        Me._currentWrapCount += 1
                                                                        ch0._currentWrapCount = Me._currentWrapCount
                                                                        ch1._currentWrapCount = Me._currentWrapCount
                                                                        ch2._currentWrapCount = Me._currentWrapCount
                                                                        ch3._currentWrapCount = Me._currentWrapCount
                                                                        ch4._currentWrapCount = Me._currentWrapCount
                                                                        ch5._currentWrapCount = Me._currentWrapCount
                                                                        ch6._currentWrapCount = Me._currentWrapCount
                                                                        ch7._currentWrapCount = Me._currentWrapCount
                                                                        ch8._currentWrapCount = Me._currentWrapCount
                                                                        ch9._currentWrapCount = Me._currentWrapCount
                                                                        ch10._currentWrapCount = Me._currentWrapCount
                                                                End If
                                                        End If
                                                Next

                                                ' The batch's end position becomes the interleaved
                                                ' head. If it meets the tail, the tail moves by one
                                                ' reading, not by a whole scan.
                                                Me._headIndex = bufferIndex
                                                If Me._headIndex = Me._interleavedTailIndex Then
                                                        Me._interleavedTailIndex += 1
                                                        If Me._interleavedTailIndex >= Me._DataBuffer.Length Then
                                                                Me._interleavedTailIndex = 0
                                                        End If
                                                End If
                                        End SyncLock

                                        SyncLock Me
                                                ' Recounted under the lock from the updated head,
                                                ' tail and wrap counts.
                                                Me._availableScans = Me.CalculateAvailableScans()
                                        End SyncLock

                                        ' The same count is passed in the event, so handlers can
                                        ' size their reads without calling back.
                                        If Me._availableScans >= Me._newDataMinimum Then
                                                newBinaryData.ChannelsEnabled = Me._channelsEnabled
                                                newBinaryData.Scans = Me._availableScans
                                                RaiseEvent NewData(Me, newBinaryData)
                                        End If

                                        ' Returns readings, not scans. In the 3-channel example
                                        ' above, that is 9.
                                        Return readingsToRead
                                End If

                                Return 0

                        Catch ex As Exception
                                ' Any exception returns -1. Readings stored before the exception
                                ' stay in the buffers.
                                Return -1
                        End Try

                End Function

                ''' <summary>
                ''' Calculates the number of complete scans that are available in the interleaved data buffer.
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function CalculateAvailableScans() As Integer

                        Dim availableScans As Integer
                        Dim wrappedScans As Integer
                        Dim partialScans As Integer

                        Try
                                ' Zero enabled channels means nothing to count. A negative count
                                ' is reported as -1.
                                If Me._channelsEnabled = 0 Then Return 0
                                If Me._channelsEnabled < 0 Then Return -1

                                ' The scan count depends on how far the wrap count has moved past
                                ' the reader's recorded wrap count.
                                Select Case Me._previousWrapCount
                                        Case Me._currentWrapCount
                                                ' With no wrap between them, for example head 30,
                                                ' tail 12 and 3 channels, (30 - 12) \ 3 = 6 scans.
                                                availableScans = (Me._headIndex - Me._interleavedTailIndex) \ Me._channelsEnabled
                                                If availableScans < 0 Then availableScans = 0
                                                Return availableScans
                                        ' Two or more wraps behind means the ring has been
                                        ' overwritten, so its full capacity is reported.
                                        Case Is < Me._currentWrapCount - 1
                                                wrappedScans = DEFAULT_DATA_BUFFER_SIZE
                                                If wrappedScans < 0 Then wrappedScans = 0
                                                Return wrappedScans
                                        Case Is < Me._currentWrapCount
                                                ' One wrap behind: if the head has passed the tail
                                                ' the ring is full. Otherwise, for example tail 12,
                                                ' head 6 and 3 channels, the result is
                                                ' DEFAULT_DATA_BUFFER_SIZE - 2.
                                                If Me._headIndex >= Me._interleavedTailIndex Then Return DEFAULT_DATA_BUFFER_SIZE
                                                partialScans = DEFAULT_DATA_BUFFER_SIZE - (Me._interleavedTailIndex - Me._headIndex) \ Me._channelsEnabled
                                                If partialScans < 0 Then partialScans = 0
                                                Return partialScans
                                End Select

                                ' Reached when the previous wrap count is ahead of the current
                                ' one.
                                Return -1

                        Catch ex As Exception
                                Return -1
                        End Try

                End Function

                ''' <summary>
                ''' Reads the serial number from the device.
                ''' </summary>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Private Function GetSerialNumber() As String

                        ' Stale input is discarded so earlier replies are not parsed as the serial
                        ' number. This talks to the serial port directly, bypassing the
                        ' connection's Write and Read.
                        Me._Connection._SerialPort.DiscardInBuffer()
                        Me._Connection._SerialPort.Write("info 6" & Chr(13))

                        Dim timer As Stopwatch = New Stopwatch
                        timer.Start()
                        ' This waits up to 10 s for at least 12 bytes.
                        While Me._Connection._SerialPort.BytesToRead < 12 And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                                Thread.Sleep(10)
                        End While
                        timer.Stop()

                        ' Takes all text buffered so far, which includes the command echo.
                        Dim response As String = Me._Connection._SerialPort.ReadExisting()

                        ' Replies shorter than 18 characters give "".
                        If Len(response) >= 18 Then
                                Try
                                        ' Skips the six-character "info 6" echo plus one
                                        ' separator, then takes 8 characters. If those characters
                                        ' run past the end, Substring throws and the result is "".
                                        Dim position As Integer = response.IndexOf("info 6")
                                        response = response.Substring(position + 7, 8)
                                Catch ex As Exception
                                        response = ""
                                End Try
                        Else
                                response = ""
                        End If

                        Return response

                End Function

#End Region

        End Class


End Namespace
