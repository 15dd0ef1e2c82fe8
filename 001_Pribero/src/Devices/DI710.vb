Imports System.Threading
Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices

''' <summary>
''' Driver for the DI-710. It sends setup commands over IConnectionIO and decodes two-byte samples
''' into an interleaved ring. Each channel keeps its own copy of the ring, indexed by scan number.
''' </summary>
Public Class DI710
    Implements IDevice

    Friend Const ModelName As String = "DI-710"

#Region "Data Members"
    Public WithEvents _Connection As IConnection = Nothing
    Private _Channels As List(Of IChannel)
    Private _scanList As List(Of IChannel)
    Friend _SampleRate As Double
    Friend _BaseClockFrequency As Double
    Friend _ClockDivider As List(Of Double)
    Private _Description As String
    Private _Running As Boolean
    Private _acquiring As Boolean
    Private _newDataMinimum As Integer
    Friend _headIndex As Integer = 0
    Friend _interleavedTailIndex As Integer = 0
    Private _DataBuffer() As Int16
    Friend _channelsEnabled As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Private _asciData As String = ""
    Private _availableScans As Integer = 0
    Friend _StorageEnabled As Integer = 0
    Friend _PGHFlag As Boolean = False
    Private _CalConstant(3) As Double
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

#End Region

#Region "Constructor"

    Public Sub New()
        _scanList = New List(Of IChannel)
        _BaseClockFrequency = 14400.0
        _acquiring = False
        _Running = False
        _newDataMinimum = 0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(0.0)
        _ClockDivider.Add(0.0)

        ' Channel n is added at index n: 0-15 are analog and 16 is digital. ProcessBinaryData
        ' looks channels up by Number on this basis.
        _Channels = New List(Of IChannel)
        ch0 = New DI710AnalogVoltageIn(Me)
        ch0._ChannelNumber = 0
        _Channels.Add(ch0)
        ch1 = New DI710AnalogVoltageIn(Me)
        ch1._ChannelNumber = 1
        _Channels.Add(ch1)
        ch2 = New DI710AnalogVoltageIn(Me)
        ch2._ChannelNumber = 2
        _Channels.Add(ch2)
        ch3 = New DI710AnalogVoltageIn(Me)
        ch3._ChannelNumber = 3
        _Channels.Add(ch3)
        ch4 = New DI710AnalogVoltageIn(Me)
        ch4._ChannelNumber = 4
        _Channels.Add(ch4)
        ch5 = New DI710AnalogVoltageIn(Me)
        ch5._ChannelNumber = 5
        _Channels.Add(ch5)
        ch6 = New DI710AnalogVoltageIn(Me)
        ch6._ChannelNumber = 6
        _Channels.Add(ch6)
        ch7 = New DI710AnalogVoltageIn(Me)
        ch7._ChannelNumber = 7
        _Channels.Add(ch7)
        ch8 = New DI710AnalogVoltageIn(Me)
        ch8._ChannelNumber = 8
        _Channels.Add(ch8)
        ch9 = New DI710AnalogVoltageIn(Me)
        ch9._ChannelNumber = 9
        _Channels.Add(ch9)
        ch10 = New DI710AnalogVoltageIn(Me)
        ch10._ChannelNumber = 10
        _Channels.Add(ch10)
        ch11 = New DI710AnalogVoltageIn(Me)
        ch11._ChannelNumber = 11
        _Channels.Add(ch11)
        ch12 = New DI710AnalogVoltageIn(Me)
        ch12._ChannelNumber = 12
        _Channels.Add(ch12)
        ch13 = New DI710AnalogVoltageIn(Me)
        ch13._ChannelNumber = 13
        _Channels.Add(ch13)
        ch14 = New DI710AnalogVoltageIn(Me)
        ch14._ChannelNumber = 14
        _Channels.Add(ch14)
        ch15 = New DI710AnalogVoltageIn(Me)
        ch15._ChannelNumber = 15
        _Channels.Add(ch15)
        ch16 = New DI710Digital(Me)
        ch16._ChannelNumber = 16
        _Channels.Add(ch16)

        ' These values stay in use until GetCalConstants parses a reply.
        _CalConstant(0) = 32768.0
        _CalConstant(1) = 32768.0
        _CalConstant(2) = 32768.0
        _CalConstant(3) = 32768.0
        _SampleRate = 100.0
        _Description = ""
        _Running = False
        _acquiring = False
        _availableScans = 0
        _newDataMinimum = 0
        _BaseClockFrequency = 14400.0
        _ClockDivider = New List(Of Double)
        _ClockDivider.Add(144.0)
        _ClockDivider.Add(0.0)
        _serialNumber = ""

    End Sub
#End Region

#Region "Implementation of IDevice"

    ''' <summary>
    '''     Which returns the number of scans (clock ticks) that are buffered in the internal
    '''     device buffer and available for retrieval
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property NumberOfScansAvailable() As Integer
        Get
            ' This uses the same lock as ProcessBinaryData, so the head, tail and wrap counts are
            ' read as one consistent set.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property

    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
        Return False
    End Function

    Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
        Get
            ' This returns a copy of the list, so callers cannot add or remove channels. The
            ' channel objects themselves are shared.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property

    Dim _serialNumber As String
    Public ReadOnly Property SerialNumber() As String Implements IDevice.SerialNumber
        Get
            Try
                ' The serial number is cached once it is non-empty. An empty value triggers
                ' another query, and query errors go to the caller.
                If _serialNumber = "" Then _serialNumber = GetSerialNumber()
                Return _serialNumber
            Catch exSN As Exception
                Throw exSN
            End Try
        End Get
    End Property

    Public Event NewData As NewDataEventHandler Implements IDevice.NewData

    Public Property Connection() As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal Value As IConnection)
            _Connection = Value
            ' Each assignment adds a handler, and none is removed here, so assigning a connection
            ' twice subscribes OnNewData twice. A connection that is not IConnectionIO throws here
            ' after _Connection has already been replaced.
            AddHandler DirectCast(_Connection, IConnectionIO).NewData, AddressOf OnNewData
        End Set
    End Property
    ''' <summary>
    ''' Call the IDevice's Read method to aquire data in the channel.Interleaved buffer.
    ''' </summary>
    ''' <typeparam name="T">This method can take one of several buffer array types as its first argument.
    ''' This is declared in the method signature as <T>. This is a Generic type parameter which will
    ''' be substituted in by the compiler or runtime system.</typeparam>
    ''' <param name="buffer">The type T array into which the data are to be copied.</param>
    ''' <param name="offset">The index in the buffer array at which copying of the
    ''' requested channels is to begin.</param>
    ''' <param name="scans">The number of scans for each channel requested</param>
    ''' <returns>The number of scans actually written into the buffer array
    ''' or -1 for an error.</returns>
    ''' <remarks>In this interleaved implementation it will only work if all of the
    ''' enabled channels are alike - for instance, they are all analog 24 bit channels
    ''' or all analog channels.
    ''' </remarks>
    Public Function GetInterleavedData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try
            Dim channelData As List(Of Queue(Of Int16))
            Dim dataRead As Int16()
            Dim chan As IIn
            Dim i, j, k As Integer
            Dim scansRead As Integer = 0
            Dim returnScans As Integer

            'enqueue each channel's data in a list - List(i)

            returnScans = scans
            j = 0
            k = 0
            scansRead = 0
            i = 0
            channelData = New List(Of Queue(Of Int16))
            For Each chan In Channels
                If chan.Enabled Then
                    'read data from each enabled channel - enqueing each Queue
                    While scansRead < scans
                        ' This spins without sleeping until the channel reports at least the
                        ' requested number of scans.
                        scansRead = chan.Available
                    End While
                    ' New Int16(scans) has scans + 1 elements. Only the first scans are filled.
                    dataRead = New Int16(scans) {}
                    chan.GetData(Of Int16)(dataRead, 0, scans)
                    Dim enqueuedData As New Queue(Of Int16)(dataRead)
                    channelData.Add(enqueuedData)
                End If
            Next
            'now we've read the scans requested from each channel - 
            'buffer(offset + i x _channelsEnabled + j ) = channelData(j).dequeue
            For j = 0 To scans - 1
                ' The output layout is offset + scan * channels + order within the scan. With 3
                ' channels and offset 10, scan 1 of the third enabled channel goes to index 15.
                ' _channelsEnabled must equal the number of queues built above, or the exception
                ' path returns -1.
                For i = 0 To _channelsEnabled - 1
                    buffer.SetValue(channelData(i).Dequeue, k + offset)
                    k = k + 1
                Next
            Next
            ' After the loop, j equals scans, so the requested count is returned. A request for 0
            ' scans returns 0.
            Return j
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

    Public ReadOnly Property BurstRateDivider() As System.Collections.Generic.List(Of Double) Implements IDevice.BurstRateDivider
        Get
            Return New List(Of Double)(_ClockDivider)
        End Get
    End Property

    Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum
        End Get
        Set(ByVal Value As Integer)
            _newDataMinimum = Value
        End Set
    End Property

    Public ReadOnly Property ChannelsEnabled() As Integer
        Get
            'This property iterates through the Channels list
            'and reports how many channels are enabled.
            Dim enabled As Integer = 0
            ' The fixed range 0 to 16 relies on the 17 channels added in the constructor. Reading
            ' this property also refreshes _channelsEnabled, which the clock divider search and
            ' the decoder both use, but only while not acquiring, so a running stream keeps it.
            For i As Integer = 0 To 16
                If Channels(i).Enabled Then enabled = enabled + 1
            Next
            If Not _acquiring Then _channelsEnabled = enabled
            Return enabled
        End Get
    End Property

    Public Function Connect() As StartResultCode
        Try
            _Connection.Connect()
            If _Connection.IsConnected Then
                ' Reading the serial number right after connecting refreshes the cached value for
                ' this unit.
                _serialNumber = GetSerialNumber()
                Return StartResultCode.Success
            Else
                Return StartResultCode.GeneralFailure
            End If
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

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

    Public Function Start() As StartResultCode Implements IDevice.Start
        Try
            'The start() function needs to send a start (ASCII) command 
            'appended with a character with a value of decimal 83
            'The start() function needs submit this to the device until it responds
            'with an echo of S1 (decimal 83 followed by decima 49
            Dim SC1EchoFound As Boolean = False
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""

            ResetChannels()

            _channelsEnabled = ChannelsEnabled
            DeriveSampleRate(_SampleRate)

            'make sure the device is connected and the message buffer is read
            'before sending additional messages.
            If Not (_Connection.IsConnected) Then _Connection.Connect()
            ' Bytes left on the link are drained so that the replies to the commands below are not
            ' mixed with old data.
            If (DirectCast(_Connection, IConnectionIO).Available > 0) Then
                'read any existing data and chuck it
                Dim messageLength As Integer = DirectCast(_Connection, IConnectionIO).Available
                Dim messageBuffer(0 To messageLength - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(messageBuffer, 0, messageLength)
            End If

            'get these values from the device:
            Dim resultCode As Integer
            resultCode = GetCalConstants()
            If resultCode < 0 Then
                'error was encountered - cal constants default to 32768
                Return StartResultCode.GeneralFailure
            End If
            'setup the scan list and enable the appropriate channels
            resultCode = SetUpScanList()
            If resultCode >= 0 Then
                'channels enabled
                Me._channelsEnabled = resultCode
            Else
                'error was encountered
                Return StartResultCode.GeneralFailure
            End If
            'set the divider and such for the next scan
            resultCode = SetCounterOnDevice(_SampleRate)
            If resultCode < 0 Then Return StartResultCode.GeneralFailure
            ' _DataBuffer holds 1000000 scans. For 4 channels that is 4,000,000 Int16 values (8
            ' MB). With 0 channels the array is empty.
            resultCode = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE
            ReDim _DataBuffer(0 To resultCode - 1)
            System.Threading.Thread.Sleep(100)

            ' The ring indexes are cleared again after the buffer is allocated, so the ring is
            ' empty when the start command goes out.
            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            Dim stcmd As String = vbNullChar & "S" & "1"
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(stcmd), 0, Len(stcmd))
            Dim cmd As String = "S" & "1"
            Dim buf(0 To 0) As Byte
            Dim buf2 As String = ""
            Dim Stopwatch As New Stopwatch
            Stopwatch.Start()
            ' buf2 only ever holds a prefix of "S1", and a byte that breaks the prefix clears it.
            ' Example: "x" clears it, "S" is kept, and "1" completes the echo. This loop waits up
            ' to 10 s for the echo; without it the start has failed.
            While SC1EchoFound = False And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT
                System.Threading.Thread.Sleep(5)
                If DirectCast(_Connection, IConnectionIO).Available > 0 Then
                    resultCode = DirectCast(_Connection, IConnectionIO).Read(buf, 0, 1)
                    buf2 = buf2 & System.Text.Encoding.ASCII.GetString(buf)
                    If buf2 = cmd Then SC1EchoFound = True

                    For i As Integer = 0 To Len(buf2) - 1
                        If buf2.Substring(0) <> cmd.Substring(0, Len(buf2)) Then
                            buf2 = ""
                        End If
                    Next
                End If
            End While
            If Not SC1EchoFound Then Return StartResultCode.GeneralFailure
            ' The flags are set only after the echo, so OnNewData starts decoding only once the
            ' device has confirmed the start.
            _acquiring = True
            _Running = True
            Return StartResultCode.Success


        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

    Public Sub [Stop]() Implements IDevice.Stop
        'The stop() function needs to send a stop (ASCII) command 
        'appended with a character with a value of 48

        Dim stopCommand As String = vbNullChar & "T0"
        ' Only IConnectionIO links are supported. Any other link throws before the flags are
        ' cleared, so IsRunning stays True.
        If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(stopCommand), 0, Len(stopCommand))
            System.Threading.Thread.Sleep(100)
            If DirectCast(_Connection, IConnectionIO).Available > 0 Then
                Dim messageLength As Integer = DirectCast(_Connection, IConnectionIO).Available
                Dim messageBuffer(0 To messageLength) As Byte
                DirectCast(_Connection, IConnectionIO).Read(messageBuffer, 0, messageLength)
            End If
        Else
            Throw New NotImplementedException
        End If
        ' Bytes that arrive after the drain above stay on the connection, because OnNewData
        ' ignores them once _acquiring is False.
        _acquiring = False
        _Running = False
    End Sub

    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Data arriving while not acquiring is left on the connection. Start drains it before the
        ' next run.
        If _acquiring Then
            'read data and process the data
            ProcessBinaryData()
        End If
    End Sub

    Public Event Gap As GapEventHandler Implements IDevice.Gap

    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub

#End Region

#Region "Device Specific Functions"

    ''' <summary>
    ''' Clears each channel's ring so that Available starts at 0 for the new run. Also empties
    ''' _scanList before it is rebuilt.
    ''' </summary>
    Private Function ResetChannels() As Integer
        Try
            _scanList.Clear()
            For Each chan As IChannel In _Channels
                If TypeOf chan Is DI710AnalogVoltageIn Then
                    DirectCast(chan, DI710AnalogVoltageIn)._HeadIndex = 0
                    DirectCast(chan, DI710AnalogVoltageIn)._TailIndex = 0
                    DirectCast(chan, DI710AnalogVoltageIn)._CurrentWrapCount = 0
                    DirectCast(chan, DI710AnalogVoltageIn)._PreviousWrapCount = 0
                    DirectCast(chan, DI710AnalogVoltageIn)._Available = 0
                ElseIf TypeOf chan Is DI710Digital Then
                    DirectCast(chan, DI710Digital)._HeadIndex = 0
                    DirectCast(chan, DI710Digital)._TailIndex = 0
                    DirectCast(chan, DI710Digital)._CurrentWrapCount = 0
                    DirectCast(chan, DI710Digital)._PreviousWrapCount = 0
                    DirectCast(chan, DI710Digital)._Available = 0
                End If
            Next
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the reply straight from the serial port, so the connection must be a UsbConnection.
    ''' The reply needs at least 12 characters. The two characters starting 10 after "N0" equal to
    ''' "00" clear _PGHFlag, and any other value sets it. DeriveClockDividers reads that flag to
    ''' choose where its search starts.
    ''' </summary>
    Private Function GetSerialNumberOverUsb() As String
        'discard any existing data in the buffer:
        DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & "N0")
        Dim serialNumberTimer As New Stopwatch
        serialNumberTimer.Start()
        While DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 6
            Thread.Sleep(10)
        End While
        serialNumberTimer.Stop()
        Dim serialNumberResponse As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
        If Len(serialNumberResponse) >= 12 Then
            Try
                Dim indx As Integer = serialNumberResponse.IndexOf("N0")
                Dim firmwarePGH As String = serialNumberResponse.Substring(indx + 10, 2)
                If firmwarePGH = "00" Then
                    _PGHFlag = False
                Else
                    _PGHFlag = True
                End If
                serialNumberResponse = serialNumberResponse.Substring(indx + 2, 8)
            Catch ex As Exception
                serialNumberResponse = ""
            End Try
        Else
            serialNumberResponse = ""
        End If
        Return serialNumberResponse
    End Function

    Private Function GetSerialNumber() As String
        Try
            'discard any existing data in the buffer:
            Dim bytesWaiting As Integer = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting > 0 Then
                Dim bytesToDiscard(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(bytesToDiscard, 0, bytesWaiting)
            End If
            Dim cmd As String = vbNullChar & "N0"
            Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(cmd)
            DirectCast(_Connection, IConnectionIO).Write(cmdBuffer, 0, Len(cmd))
            Dim serialNumberTimer As New Stopwatch
            serialNumberTimer.Start()
            ' This waits up to 10 s for at least 12 bytes.
            While DirectCast(_Connection, IConnectionIO).Available < 12 And serialNumberTimer.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            serialNumberTimer.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            Dim messageBuffer(0 To bytesWaiting - 1) As Byte
            DirectCast(_Connection, IConnectionIO).Read(messageBuffer, 0, bytesWaiting)
            Dim serialNumberResponse As Byte()
            ' The 8 bytes after "N0" are taken. A Nothing result makes GetString throw, and that
            ' exception is passed on to the caller.
            serialNumberResponse = GetBytesAfterSignature(messageBuffer, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)
            cmd = System.Text.Encoding.ASCII.GetString(serialNumberResponse)
            Return cmd
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns length bytes starting offset + 1 bytes past the last signature byte. Example: "N0"
    ''' at indexes 4 and 5 with offset 0 copies from index 6. If the buffer is shorter than start +
    ''' length, or an exception occurs, the result is Nothing.
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(ByVal inBuffer As Byte(), ByVal signature As Byte(), ByVal offset As Integer, ByVal length As Integer) As Byte()
        Try
            Dim terminator As Integer = 0
            Dim searchByte As Byte = signature(0)
            Dim foundSearchByte As Boolean = False
            Dim returnBuffer(0 To length - 1) As Byte
            For inBufferIndex As Integer = 0 To inBuffer.Count - 1
                If searchByte = inBuffer(inBufferIndex) Then
                    foundSearchByte = True
                    terminator = terminator + 1
                    If terminator = signature.Length Then
                        terminator = inBufferIndex
                        Exit For
                    Else
                        searchByte = signature(terminator)
                    End If
                Else
                    If foundSearchByte Then
                        foundSearchByte = False
                        searchByte = signature(0)
                    End If
                End If
            Next
            terminator = terminator + offset + 1
            If inBuffer.Count >= terminator + length Then
                System.Buffer.BlockCopy(inBuffer, terminator, returnBuffer, 0, length)
            Else
                returnBuffer = Nothing
            End If
            Return returnBuffer
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double
        Try
            DeriveClockDividers(_DesiredSampleRate)
            'This is the multi-channel version - see the manual fpr single channel value
            _SampleRate = _BaseClockFrequency / ((_ClockDivider(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider(1)))
            If _SampleRate > 0 Then Return _SampleRate
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function GetCalConstants() As Integer
        'These cal constants must be in the object and ready at the analog channel's
        'data conversion
        'discard any existing data in the buffer:
        Dim bytesWaiting As Integer = DirectCast(_Connection, IConnectionIO).Available
        If bytesWaiting > 0 Then
            Dim bytesToDiscard(0 To bytesWaiting - 1) As Byte
            DirectCast(_Connection, IConnectionIO).Read(bytesToDiscard, 0, bytesWaiting)
        End If

        Dim command As String
        command = vbNullChar & "E06A4"
        DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        Dim Stopwatch As New Stopwatch
        Stopwatch.Start()
        ' This waits up to 10 s for at least 5 reply bytes, then reads and drops whatever has
        ' arrived.
        While ((DirectCast(_Connection, IConnectionIO).Available < 5) And (Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT))
            System.Threading.Thread.Sleep(10)
        End While
        Stopwatch.Stop()
        bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
        ' When nothing has arrived, bytesWaiting is 0 and the array is empty, so the read asks for
        ' 0 bytes.
        If bytesWaiting >= 0 Then
            Dim discardBuffer(0 To bytesWaiting - 1) As Byte
            DirectCast(_Connection, IConnectionIO).Read(discardBuffer, 0, bytesWaiting)
        End If
        command = vbNullChar & "Y0008"
        DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        ' Start after Stop resumes the elapsed count, so this wait shares the 10 s budget with the
        ' previous one.
        Stopwatch.Start()
        While ((DirectCast(_Connection, IConnectionIO).Available < 29) And (Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT))
            System.Threading.Thread.Sleep(10)
        End While
        Stopwatch.Stop()
        bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
        If bytesWaiting >= 0 Then
            Dim calConstantBytes(0 To bytesWaiting - 1) As Byte
            DirectCast(_Connection, IConnectionIO).Read(calConstantBytes, 0, bytesWaiting)
            command = System.Text.Encoding.ASCII.GetString(calConstantBytes)
        Else
            command = ""
        End If
        If Len(command) >= 29 Then
            Try
                Dim indx As Integer = command.IndexOf("Y0008")
                ' The 23 characters after "Y0008" and one separator are eight two-digit hex tokens
                ' separated by spaces: 8 * 2 + 7 = 23. Each constant uses the second token of a
                ' pair as its high byte. Example: "00 40" gives &H4000 = 16384, and 16384 / 32768
                ' = 0.5. A parse failure part way leaves the earlier constants already updated.
                Dim calConstantString As String = command.Substring(indx + 6, 23)
                Dim calConstantsHex As String()
                calConstantsHex = Split(calConstantString)
                command = "&H" & calConstantsHex(1) & calConstantsHex(0)
                _CalConstant(0) = CInt(command) / 32768.0
                command = "&H" & calConstantsHex(3) & calConstantsHex(2)
                _CalConstant(1) = CInt(command) / 32768.0
                command = "&H" & calConstantsHex(5) & calConstantsHex(4)
                _CalConstant(2) = CInt(command) / 32768.0
                command = "&H" & calConstantsHex(7) & calConstantsHex(6)
                _CalConstant(3) = CInt(command) / 32768.0
            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
        Return 0
    End Function

    Private Function GetCalConstantsOld() As Integer
        'These cal constants must be in the object and ready at the analog channel's
        'data conversion
        'discard any existing data in the buffer:
        DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & "E06A4")
        Dim Stopwatch As New Stopwatch
        Stopwatch.Start()
        While ((DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT))
            System.Threading.Thread.Sleep(10)
        End While
        Stopwatch.Stop()
        Dim results As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
        DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & "Y0008")
        Stopwatch.Start()
        While ((DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 29) And (Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT))
            System.Threading.Thread.Sleep(10)
        End While
        Stopwatch.Stop()
        results = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
        If Len(results) >= 29 Then
            Try
                Dim indx As Integer = results.IndexOf("Y0008")
                Dim calConstantString As String = results.Substring(indx + 6, 23)
                Dim calConstantsHex As String()
                calConstantsHex = Split(calConstantString)
                results = "&H" & calConstantsHex(1) & calConstantsHex(0)
                _CalConstant(0) = CInt(results) / 32768.0
                results = "&H" & calConstantsHex(3) & calConstantsHex(2)
                _CalConstant(1) = CInt(results) / 32768.0
                results = "&H" & calConstantsHex(5) & calConstantsHex(4)
                _CalConstant(2) = CInt(results) / 32768.0
                results = "&H" & calConstantsHex(7) & calConstantsHex(6)
                _CalConstant(3) = CInt(results) / 32768.0
            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
        Return 0
    End Function

    Private Function SetUpScanList() As Integer
        'This function assembles the scanlist and sends it to the device
        'Each channel that is enabled has a scanlist member conforming to the DI-710 protocol
        Try
            Dim scanItem As String = ""
            _scanList.Clear() 'so it can be populated with the current enabled channels.
            ' The message is NUL, "L00", four hex digits per enabled channel, then NUL, and it is
            ' sent with one more leading NUL. With two channels AL has 1 + 3 + 8 + 1 = 13
            ' characters, and the wait below is for 11 reply bytes. An element of "" keeps the
            ' channel in _scanList but adds nothing to the message.
            Dim AL As String = vbNullChar & "L00"
            For Each chan In _Channels
                If chan.Enabled Then
                    'remember what channel is where (can't use the masked value for this)   
                    _scanList.Add(chan)
                    scanItem = GetScanlistElement(chan)
                    If scanItem.Length > 0 Then
                        'a valid scan item came back from the GetScanlistElement function
                        If scanItem = "-1" Then Return -1
                        AL = AL & scanItem
                    Else
                        'Since the channel is identified as enabled but GetScanListElement Failed
                        'the error/warning should be returned for the channel.
                    End If
                End If
            Next
            AL = AL & vbNullChar
            'Make sure that any outstanding messages have been processed before starting another
            'the client application can have its own thread and request(via device specific calls)
            'data from the DI710 multiple times in a second. The device implementation is written
            'assuming that nothing else is happening (data will be available momentarily of after some
            'dwell time.)
            'discard any existing data in the buffer:
            Dim bytesWaiting As Integer = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting > 0 Then
                Dim bytesToDiscard(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(bytesToDiscard, 0, bytesWaiting)
            End If
            Dim alSent As String = vbNullChar & AL
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(alSent), 0, Len(alSent))
            Dim Stopwatch As New Stopwatch
            Stopwatch.Start()
            While DirectCast(_Connection, IConnectionIO).Available < AL.Count - 2 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting >= 0 Then
                Dim discardBuffer(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(discardBuffer, 0, bytesWaiting)
            End If
            'discard any messages returned in the buffer
            Dim ALE As String = vbNullChar & "C" & _channelsEnabled.ToString("X2")
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(ALE), 0, Len(ALE))
            Stopwatch.Restart()
            While DirectCast(_Connection, IConnectionIO).Available < 3 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting >= 0 Then
                Dim discardBuffer(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(discardBuffer, 0, bytesWaiting)
            End If
            'discard any messages returned in the buffer
            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function SetUpScanListOld() As Integer
        'This function assembles the scanlist and sends it to the device
        'Each channel that is enabled has a scanlist member conforming to the DI-710 protocol
        Try
            Dim scanItem As String = ""
            _scanList.Clear() 'so it can be populated with the current enabled channels.
            Dim AL As String = vbNullChar & "L00"
            For Each chan In _Channels
                If chan.Enabled Then
                    'remember what channel is where (can't use the masked value for this)   
                    _scanList.Add(chan)
                    scanItem = GetScanlistElement(chan)
                    If scanItem.Length > 0 Then
                        'a valid scan item came back from the GetScanlistElement function
                        If scanItem = "-1" Then Return -1
                        AL = AL & scanItem
                    Else
                        'Since the channel is identified as enabled but GetScanListElement Failed
                        'the error/warning should be returned for the channel.
                    End If
                End If
            Next
            AL = AL & vbNullChar
            'Make sure that any outstanding messages have been processed before starting another
            'the client application can have its own thread and request(via device specific calls)
            'data from the DI710 multiple times in a second. The device implementation is written
            'assuming that nothing else is happening (data will be available momentarily of after some
            'dwell time.)
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & AL)
            Dim Stopwatch As New Stopwatch
            Stopwatch.Start()
            While DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < AL.Count - 2 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            Dim discard As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            'discard any messages returned in the buffer
            discard = vbNullChar & "C" & _channelsEnabled.ToString("X2")
            Stopwatch.Restart()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(discard)
            Stopwatch.Start()

            While DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 3 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            discard = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            'discard any messages returned in the buffer
            Return _scanList.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function SetCounterOnDeviceOld(ByVal _SampleRate As Double) As Integer
        Try
            'this needs to handle both single channel mode and multichannel mode
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & "E05F2")
            Dim Stopwatch As New Stopwatch
            Stopwatch.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            Dim result As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            result = vbNullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(result)
            Stopwatch.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            result = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            result = vbNullChar & "W" & CInt(_ClockDivider(0)).ToString("X4")
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(result)
            Stopwatch.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            result = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(vbNullChar & "E0600")
            Stopwatch.Restart()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            result = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            result = vbNullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(result)
            Stopwatch.Start()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            result = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function SetCounterOnDevice(ByVal _SampleRate As Double) As Integer
        Try
            'discard any existing data in the buffer:
            Dim bytesWaiting As Integer = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting > 0 Then
                Dim bytesToDiscard(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(bytesToDiscard, 0, bytesWaiting)
            End If
            'this needs to handle both single channel mode and multichannel mode
            Dim Stopwatch As New Stopwatch
            ' X takes the burst divider, _ClockDivider(0), as two hex digits ("X2" pads to at least
            ' two), and M the counter divider, _ClockDivider(1), as four.
            Dim result As String = vbNullChar & "X" & CInt(_ClockDivider(0)).ToString("X2")
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(result), 0, Len(result))
            Stopwatch.Start()
            While (DirectCast(_Connection, IConnectionIO).Available < 3 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting >= 0 Then
                Dim discardBuffer(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(discardBuffer, 0, bytesWaiting)
            End If

            result = vbNullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(result), 0, Len(result))
            ' The stopwatch resumes rather than restarts, so this wait shares the 10 s budget with
            ' the first one.
            Stopwatch.Start()
            While (DirectCast(_Connection, IConnectionIO).Available < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting >= 0 Then
                Dim discardBuffer(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(discardBuffer, 0, bytesWaiting)
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function SetCounterOnDeviceOverUsb(ByVal _SampleRate As Double) As Integer
        Try
            'this needs to handle both single channel mode and multichannel mode
            Dim bytesWaiting As Integer = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting > 0 Then
                Dim bytesToDiscard(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(bytesToDiscard, 0, bytesWaiting)
            End If
            Dim Stopwatch As New Stopwatch
            Dim result As String = vbNullChar & "X" & CInt(_ClockDivider(0)).ToString("X2")
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(result), 0, Len(result))
            Stopwatch.Start()
            While (DirectCast(_Connection, IConnectionIO).Available < 3 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            bytesWaiting = DirectCast(_Connection, IConnectionIO).Available
            If bytesWaiting >= 0 Then
                Dim idiscardBuffer(0 To bytesWaiting - 1) As Byte
                DirectCast(_Connection, IConnectionIO).Read(idiscardBuffer, 0, bytesWaiting)
                result = System.Text.Encoding.ASCII.GetString(idiscardBuffer)
            Else
                result = ""
            End If

            result = vbNullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(result)
            Stopwatch.Restart()
            While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And Stopwatch.ElapsedMilliseconds < COMMAND_TIMEOUT)
                Thread.Sleep(10)
            End While
            Stopwatch.Stop()
            result = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function ProcessBinaryData() As Integer
        Try
            Dim rawData() As Byte
            Dim conversionsCount As Integer = 0
            Dim ccB As Integer = 0
            Dim insertPoint As Integer = _headIndex
            Dim eventData As New NewDataEventArgs
            Dim gapData As New GapEventArgs
            Dim channelNumber As Integer = 0
            Dim dataRemaining As Integer
            Dim dataToTransfer As Integer
            Dim conversionsAvailable As Integer
            Dim bufferIndex As Integer

            Dim adcDataIn As DI710AnalogVoltageIn
            Dim dioDataIn As DI710Digital

            If _channelsEnabled > 0 Then
                ' Only whole scans are taken, at two bytes per sample. With 3 channels and 20
                ' bytes waiting, 20 \ 6 = 3 scans (9 samples, 18 bytes) are read, and 2 bytes wait
                ' for the next event. _DataBuffer's length is a multiple of _channelsEnabled, so
                ' insertPoint starts every batch on a scan boundary. The gap check and the scan
                ' list lookup depend on that.
                conversionsAvailable = DirectCast(_Connection, IConnectionIO).Available \ (2 * _channelsEnabled)
                dataToTransfer = conversionsAvailable * _channelsEnabled
                dataRemaining = _DataBuffer.Count() - _headIndex
                If conversionsAvailable >= 1 Then
                    SyncLock Me
                        ReDim rawData(0 To (2 * dataToTransfer - 1))
                        DirectCast(_Connection, IConnectionIO).Read(rawData, 0, 2 * dataToTransfer)

                        ccB = 2 * (dataToTransfer - 1)
                        ' conversionsCount steps over byte pairs and ccB is the offset of the last
                        ' pair. Example: 3 channels and 2 scans read give 12 bytes and ccB = 10.
                        For conversionsCount = 0 To ccB Step 2 'this increments for the number of conversions that have been read
                            'check to make sure values are aligned - the first channel of a scan
                            'is flagged by the device in the low bit of its first byte.
                            If insertPoint Mod _channelsEnabled = 0 Then
                                'raise gap event at the first sample of a scan that is not flagged
                                'as the first channel.
                                If rawData(conversionsCount) Mod 2 = 1 Then
                                    ' As coded, the first sample of a scan must have bit 0 of its
                                    ' first byte clear, and every other sample must have it set. A
                                    ' mismatch raises Gap with the interleaved index, but
                                    ' insertPoint is not realigned, so the following samples keep
                                    ' their slots.
                                    gapData.Position = insertPoint
                                    RaiseEvent Gap(Me, gapData)
                                End If
                            Else
                                'None of the rest of the channels in the scan should be flagged.
                                If rawData(conversionsCount) Mod 2 = 0 Then
                                    gapData.Position = insertPoint
                                    RaiseEvent Gap(Me, gapData)
                                End If
                            End If
                            ' The position within the scan picks the _scanList entry, and its
                            ' Number is used as an index into _Channels. This works because the
                            ' constructor adds channel n at index n.
                            channelNumber = _scanList.Item(insertPoint Mod _channelsEnabled).Number
                            If TypeOf _Channels(channelNumber) Is DI710AnalogVoltageIn Then
                                'Analog conversion
                                adcDataIn = CType(_Channels(channelNumber), DI710AnalogVoltageIn)
                                ' Each analog sample is two bytes, low byte first. Bit 0 of each
                                ' byte is dropped, and the other seven bits of each are joined
                                ' into a 14-bit count, which is subtracted from 8192 and scaled by
                                ' the cal constant for the channel's gain. Example: bytes &HFE,
                                ' &HFE give 127 Or 16256 = 16383, so 8192 - 16383 = -8191 before
                                ' scaling. Bytes &H00, &H00 give +8192. _GainIndex must be 0 to 3
                                ' to index _CalConstant. A scaled value outside the Int16 range
                                ' throws, and the whole batch then returns -1.
                                _DataBuffer(insertPoint) = CShort(CSng(CShort(8192 - (CShort((rawData(conversionsCount + 1) And &HFE) << 6) Or CShort((rawData(conversionsCount) And &HFE) >> 1))) * _CalConstant(adcDataIn._GainIndex)))
                                ' insertPoint \ _channelsEnabled is the scan number, and it is
                                ' also the slot in the channel's own buffer. With 3 channels,
                                ' insertPoint 7 lands in slot 2. Each channel buffer therefore
                                ' needs 1000000 entries, the number of scans _DataBuffer holds.
                                adcDataIn._ChannelBuffer(insertPoint \ _channelsEnabled) = _DataBuffer(insertPoint)
                                bufferIndex = insertPoint \ _channelsEnabled + 1
                                ' The channel head wraps at 1000000, matching the scan capacity of
                                ' _DataBuffer.
                                If bufferIndex >= DEFAULT_DATA_BUFFER_SIZE Then bufferIndex = 0
                                adcDataIn._HeadIndex = bufferIndex
                                ' When the head lands on the tail, the tail is pushed one slot.
                                ' That keeps head = tail meaning empty, and the oldest sample is
                                ' dropped.
                                If adcDataIn._TailIndex = adcDataIn._HeadIndex Then
                                    adcDataIn._TailIndex += 1
                                    If adcDataIn._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        adcDataIn._TailIndex = 0
                                    End If
                                End If
                                insertPoint = Interlocked.Increment(insertPoint)
                                ' On a wrap every channel receives the new wrap count, so its own
                                ' head and tail arithmetic can tell that the buffer has gone
                                ' round.
                                If insertPoint >= _DataBuffer.Length() Then
                                    insertPoint = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
                                    ch0._CurrentWrapCount = _currentWrapCount
                                    ch1._CurrentWrapCount = _currentWrapCount
                                    ch2._CurrentWrapCount = _currentWrapCount
                                    ch3._CurrentWrapCount = _currentWrapCount
                                    ch4._CurrentWrapCount = _currentWrapCount
                                    ch5._CurrentWrapCount = _currentWrapCount
                                    ch6._CurrentWrapCount = _currentWrapCount
                                    ch7._CurrentWrapCount = _currentWrapCount
                                    ch8._CurrentWrapCount = _currentWrapCount
                                    ch9._CurrentWrapCount = _currentWrapCount
                                    ch10._CurrentWrapCount = _currentWrapCount
                                    ch11._CurrentWrapCount = _currentWrapCount
                                    ch12._CurrentWrapCount = _currentWrapCount
                                    ch13._CurrentWrapCount = _currentWrapCount
                                    ch14._CurrentWrapCount = _currentWrapCount
                                    ch15._CurrentWrapCount = _currentWrapCount
                                    ch16._CurrentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf _Channels(channelNumber) Is DI710Digital Then
                                'Digital conversion
                                dioDataIn = CType(_Channels(channelNumber), DI710Digital)
                                ' A digital sample keeps bits 1-7 of the second byte and takes bit
                                ' 7 of the first byte as bit 0. Example: first byte &H80 and
                                ' second byte &HA5 give &HA4 Or 1 = &HA5.
                                _DataBuffer(insertPoint) = CShort(rawData(conversionsCount + 1) And &HFE Or (rawData(conversionsCount) And &H80) >> 7)
                                dioDataIn._ChannelBuffer(insertPoint \ _channelsEnabled) = _DataBuffer(insertPoint)
                                bufferIndex = insertPoint \ _channelsEnabled + 1
                                If bufferIndex >= DEFAULT_DATA_BUFFER_SIZE Then bufferIndex = 0
                                dioDataIn._HeadIndex = bufferIndex
                                If dioDataIn._TailIndex = dioDataIn._HeadIndex Then
                                    dioDataIn._TailIndex += 1
                                    If dioDataIn._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        dioDataIn._TailIndex = 0
                                    End If
                                End If
                                insertPoint = Interlocked.Increment(insertPoint)
                                If insertPoint >= _DataBuffer.Length() Then
                                    insertPoint = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
                                    ch0._CurrentWrapCount = _currentWrapCount
                                    ch1._CurrentWrapCount = _currentWrapCount
                                    ch2._CurrentWrapCount = _currentWrapCount
                                    ch3._CurrentWrapCount = _currentWrapCount
                                    ch4._CurrentWrapCount = _currentWrapCount
                                    ch5._CurrentWrapCount = _currentWrapCount
                                    ch6._CurrentWrapCount = _currentWrapCount
                                    ch7._CurrentWrapCount = _currentWrapCount
                                    ch8._CurrentWrapCount = _currentWrapCount
                                    ch9._CurrentWrapCount = _currentWrapCount
                                    ch10._CurrentWrapCount = _currentWrapCount
                                    ch11._CurrentWrapCount = _currentWrapCount
                                    ch12._CurrentWrapCount = _currentWrapCount
                                    ch13._CurrentWrapCount = _currentWrapCount
                                    ch14._CurrentWrapCount = _currentWrapCount
                                    ch15._CurrentWrapCount = _currentWrapCount
                                    ch16._CurrentWrapCount = _currentWrapCount
                                End If
                            Else
                                Throw New NotSupportedException()
                            End If
                        Next
                        ' The same overrun rule applies to the interleaved indexes: the tail moves
                        ' one ahead when the head reaches it.
                        _headIndex = insertPoint
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If
                    End SyncLock
                    ' The count is taken under the same lock as NumberOfScansAvailable. NewData is
                    ' raised outside that lock, so a handler does not run while holding Me.
                    SyncLock Me
                        _availableScans = CalculateAvailableScans()
                    End SyncLock
                    ' With _newDataMinimum at 0, every batch of one or more scans raises NewData.
                    If _availableScans >= _newDataMinimum Then
                        'enough scans are available - raise the new data event.
                        eventData.ChannelsEnabled = _channelsEnabled
                        eventData.Scans = _availableScans
                        RaiseEvent NewData(Me, eventData)
                    End If
                    Return dataToTransfer
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function CalculateAvailableScans() As Integer
        'how many scans are available?
        'This routine compares the interleaved head and tail indexes
        'for available scans.

        Dim bufferCounts As Integer
        Dim WrapCountDifference As Integer
        'compare previous count to current count - difference determines calc
        Dim returnScans As Integer

        Try

            ' With no enabled channels there is nothing to report. A negative count is treated as
            ' an error.
            If _channelsEnabled = 0 Then
                'Since the channel list is empty return 0
                Return 0
            ElseIf _channelsEnabled < 0 Then
                Return -1
            End If

            ' This compares the wrap count seen by the reader with the current one. When they are
            ' equal, the result is the head-tail gap in scans: head 30, tail 6 and 4 channels give
            ' 6. More than one wrap behind gives the full 1000000. Exactly one wrap behind gives
            ' 1000000 if the head has passed the tail, otherwise 1000000 - (tail - head) \
            ' channels: tail 10, head 4 and 2 channels give 999997. A previous count above the
            ' current one falls through to -1.
            WrapCountDifference = _previousWrapCount
            Select Case WrapCountDifference
                Case _currentWrapCount
                    returnScans = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If returnScans < 0 Then returnScans = 0
                    Return returnScans
                Case Is < _currentWrapCount - 1
                    bufferCounts = DEFAULT_DATA_BUFFER_SIZE
                    If bufferCounts < 0 Then
                        bufferCounts = 0
                    End If
                    Return bufferCounts
                Case Is < _currentWrapCount
                    If _headIndex >= _interleavedTailIndex Then
                        Return DEFAULT_DATA_BUFFER_SIZE
                    Else
                        returnScans = DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ _channelsEnabled
                        If returnScans < 0 Then
                            returnScans = 0
                        End If
                        Return returnScans
                    End If
            End Select
            'bad wrap condition - flag error
            Return -1
        Catch ex As Exception
            Return -1
        End Try

    End Function

    Private Function DeriveClockDividers(ByVal _SampleRate As Double) As Integer
        Try
            'Because the A/D Scan point clock is based on the round robin clock, the base clock of the device
            'is calculated by the number of channels enabled because the A/D scan point
            If _SampleRate < 0 Or _channelsEnabled < 1 Then Return -1
            Dim RTDF As Integer = 0
            Dim DBDF As Integer = 0
            Dim MBC As Double = 0
            Dim ESR As Double = 0
            ' The best delta starts at the base frequency, so any candidate closer than that wins.
            ' If none does, both dividers are set to 0.
            Dim SampleRateDeltaMin As Double = _BaseClockFrequency
            Dim BestDBDF As Integer = 0
            Dim BestRTDF As Integer = 0
            Dim SampleDelta As Double = 0
            'rtdf is the divisor for the base clock
            'Dbdf divides down from the intermediate clock which is derived from the base clock
            'Minimum base clock is 13
            'Maximum base clock is 65535
            'esr is scan point clock - delay between scan points
            'I want the highest base delta frequency and the divisor for the
            'intermediate clock which is started on the last scan point
            'That value will be closest to the desired acquire rate
            'Min base clock divisor
            MBC = _BaseClockFrequency / _SampleRate / (_channelsEnabled + _StorageEnabled + DBDF) - 1
            ' The search picks RTDF and DBDF so that base / ((channels + storage + DBDF) * (RTDF +
            ' 1)) comes closest to the requested rate. Example: 14400 Hz, 100 Hz wanted, 2
            ' channels. MBC = 14400 / 100 / 2 - 1 = 71, so the search starts at 13. RTDF 13 gives
            ' DBDF 8 and 14400 / (10 * 14) = 102.857 Hz. RTDF 15 gives DBDF 7 and 14400 / (9 * 16)
            ' = 100 Hz exactly, which ends the search. _PGHFlag or an MBC below 13 lets RTDF start
            ' at 0 instead.
            If _PGHFlag Or MBC < 13 Then
                For RTDF = 0 To 255
                    DBDF = CInt(Math.Round(_BaseClockFrequency / _SampleRate / (RTDF + 1) - (_channelsEnabled + _StorageEnabled)))
                    ' DBDF is capped at 32767 before the rate it gives is evaluated.
                    If DBDF > 32767 Then DBDF = 32767
                    If DBDF < 0 Then DBDF = 0
                    ESR = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + DBDF) * (RTDF + 1))
                    SampleDelta = Math.Abs((ESR) - _SampleRate)
                    If SampleDelta < SampleRateDeltaMin Then
                        SampleRateDeltaMin = SampleDelta
                        BestDBDF = DBDF
                        BestRTDF = RTDF
                    End If
                    If SampleRateDeltaMin = 0 Then Exit For
                Next RTDF
            Else
                For RTDF = 13 To 255
                    DBDF = CInt(Math.Round(_BaseClockFrequency / _SampleRate / (RTDF + 1) - (_channelsEnabled + _StorageEnabled)))
                    If DBDF > 32767 Then DBDF = 32767
                    If DBDF < 0 Then DBDF = 0
                    ESR = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + DBDF) * (RTDF + 1))
                    SampleDelta = Math.Abs((ESR) - _SampleRate)
                    If SampleDelta < SampleRateDeltaMin Then
                        SampleRateDeltaMin = SampleDelta
                        BestDBDF = DBDF
                        BestRTDF = RTDF
                    End If
                    If SampleRateDeltaMin = 0 Then Exit For
                Next RTDF
            End If
            _ClockDivider(0) = BestRTDF
            _ClockDivider(1) = BestDBDF
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function GetScanlistElement(ByVal _channel As IChannel) As String
        'This function populates the element with the data needed for that channel
        'and other numbers (Counting channel, digital channel etc
        Try
            Dim channelData As Integer = 0
            If TypeOf _channel Is DI710AnalogVoltageIn Then
                With DirectCast(_channel, DI710AnalogVoltageIn)
                    If .InputConfiguration = InputConfiguration.Differential Then
                        channelData = &HF000
                    Else
                        channelData = &HE000
                    End If
                    ' The element keeps the configuration in the top nibble (&HE single-ended, &HF
                    ' differential), _GainIndex in bits 8-11 and Number in the low bits. A
                    ' single-ended channel 3 at gain index 2 gives &HE203. Digital channels always
                    ' send "F010". Other channel types or an exception return "".
                    channelData = channelData Or (._GainIndex << 8)
                    channelData = channelData Or .Number
                End With
            ElseIf TypeOf _channel Is DI710Digital Then
                ' 1111 xxxx xxxx xxxx
                'x for do not care - digital acquisition is bit masked to send/receive value 
                channelData = &HF010
            Else
                Return ""
            End If
            Return channelData.ToString("X4")
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
End Namespace
