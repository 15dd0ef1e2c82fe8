Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Imports Pribero.Connections
Imports Pribero.Devices
Imports Pribero.Channels

Namespace Devices

    Public Class DI718
        Implements IDevice

#Region " Constants"
        Friend Const ModelName As String = "DI-718"
#End Region

#Region "Declarations"

        Private _Channels As List(Of IChannel)
        Friend _SampleRate As Double
        Private _Description As String
        Public WithEvents _Connection As IConnection = Nothing
        Private _scanList As List(Of IChannel)
        Friend _BaseClockFrequency As Double
        Friend _ClockDivider As List(Of Double)
        Private _Running As Boolean
        Private _acquiring As Boolean
        Private _newDataMinimum As Int32
        Friend _headIndex As Int32 = 0
        Friend _interleavedTailIndex As Int32 = 0
        Private _DataBuffer() As Short
        Friend _channelsEnabled As Int32 = 0
        Friend _currentWrapCount As Int32 = 0
        Friend _previousWrapCount As Int32 = 0
        Private _asciData As String = ""
        Private _availableScans As Int32 = 0
        Friend _StorageEnabled As Int32 = 0
        Friend _PGHFlag As Boolean = False
        Private _CalConstant(7) As Double

        Private ch0 As DI718AnalogVoltageIn
        Private ch1 As DI718AnalogVoltageIn
        Private ch2 As DI718AnalogVoltageIn
        Private ch3 As DI718AnalogVoltageIn
        Private ch4 As DI718AnalogVoltageIn
        Private ch5 As DI718AnalogVoltageIn
        Private ch6 As DI718AnalogVoltageIn
        Private ch7 As DI718AnalogVoltageIn
        Private ch8 As DI718Digital

        Friend Lockobject As New Object
        Private _serialNumber As String

#End Region

#Region "Events"

        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        Public Event Gap As GapEventHandler Implements IDevice.Gap

#End Region

#Region "Constructors"

        Public Sub New()
            _scanList = New List(Of IChannel)
            _BaseClockFrequency = 14400
            _acquiring = False
            _Running = False
            _newDataMinimum = 0
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(0)
            _ClockDivider.Add(0)
            _Channels = New List(Of IChannel)
            ' ProcessBinaryData indexes _Channels by Number, so each channel number must equal its
            ' position in the list.
            ch0 = New DI718AnalogVoltageIn(Me)
            ch0._ChannelNumber = 0
            _Channels.Add(ch0)
            ch1 = New DI718AnalogVoltageIn(Me)
            ch1._ChannelNumber = 1
            _Channels.Add(ch1)
            ch2 = New DI718AnalogVoltageIn(Me)
            ch2._ChannelNumber = 2
            _Channels.Add(ch2)
            ch3 = New DI718AnalogVoltageIn(Me)
            ch3._ChannelNumber = 3
            _Channels.Add(ch3)
            ch4 = New DI718AnalogVoltageIn(Me)
            ch4._ChannelNumber = 4
            _Channels.Add(ch4)
            ch5 = New DI718AnalogVoltageIn(Me)
            ch5._ChannelNumber = 5
            _Channels.Add(ch5)
            ch6 = New DI718AnalogVoltageIn(Me)
            ch6._ChannelNumber = 6
            _Channels.Add(ch6)
            ch7 = New DI718AnalogVoltageIn(Me)
            ch7._ChannelNumber = 7
            _Channels.Add(ch7)
            ch8 = New DI718Digital(Me)
            ch8._ChannelNumber = 8
            _Channels.Add(ch8)

            ' These defaults are replaced on every Start by GetCalConstants, which fails the start
            ' if the constants cannot be read. Index n is the analog channel with number n, and
            ' the digital channel uses no constant.
            _CalConstant(0) = 32768D
            _CalConstant(1) = 32768D
            _CalConstant(2) = 32768D
            _CalConstant(3) = 32768D
            _CalConstant(4) = 32768D
            _CalConstant(5) = 32768D
            _CalConstant(6) = 32768D
            _CalConstant(7) = 32768D

            _SampleRate = 100
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0
            _BaseClockFrequency = 14400
            ' This second block overrides the values set earlier in the constructor. The dividers
            ' start as burst 144 and counter 0.
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(144)
            _ClockDivider.Add(0)

            _serialNumber = ""

        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property NumberOfScansAvailable() As Integer
            Get
                Dim scans As Int32 = 0
                ' Uses the same lock as ProcessBinaryData, so the head, tail and lap counts are
                ' read together.
                SyncLock Me
                    scans = CalculateAvailableScans()
                End SyncLock
                Return scans
            End Get
        End Property

        Public Function ChangeChannelType(number As Integer, newType As Type) _
               As Boolean _
               Implements IDevice.ChangeChannelType
            Return False
        End Function

        Public ReadOnly Property Channels() As List(Of IChannel) _
               Implements IDevice.Channels
            Get
                ' The list is a copy, but the channel objects in it are shared.
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String _
               Implements IDevice.SerialNumber
            Get
                Try
                    ' An empty string means "not yet read", so an empty reply causes the device to
                    ' be queried again on every read.
                    If _serialNumber = "" Then
                        _serialNumber = GetSerialNumber()
                    End If
                    Return _serialNumber
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
        End Property

        Public Property Connection() As IConnection _
               Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal connection As IConnection)
                _Connection = connection
                ' Every assignment adds another OnNewData subscription, and nothing here removes
                ' one. DirectCast throws when the connection does not implement IConnectionIO.
                AddHandler DirectCast(_Connection, IConnectionIO).NewData, AddressOf OnNewData
            End Set
        End Property

        ''' <summary>
        ''' Output is scan-major: with 2 enabled channels and 3 scans, buffer gets A0 B0 A1 B1 A2 B2
        ''' starting at offset. On success it returns the number of scans copied, which is the final
        ''' value of i, and -1 on any exception.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(buffer() As T, offset As Integer,
                                                scans As Integer) As Integer _
                                                Implements IDevice.GetInterleavedData
            Try
                Dim channelsRead As Integer = 0
                Dim scansAvailable As Integer = 0
                Dim i As Integer
                Dim j As Integer = 0
                Dim cnt As Integer = offset

                Dim qList As New List(Of Queue(Of Int16))
                ' Each channel is cast to IIn, and a channel that is not IIn throws, which returns
                ' -1. qList is filled in Channels order and then indexed up to _channelsEnabled -
                ' 1, so that count has to match the number of enabled channels.
                For Each ch As IIn In Channels
                    If (ch.Enabled = True) Then
                        Do Until scansAvailable >= scans
                            scansAvailable = ch.Available
                        Loop
                        ' The array has scans + 1 elements. Only the first scans values are
                        ' dequeued below.
                        Dim intBuffer(scans) As Int16
                        ch.GetData(intBuffer, 0, scans)
                        Dim q As New Queue(Of Int16)(intBuffer)
                        qList.Add(q)
                    End If
                Next
                Dim maxScans As Int32 = scans - 1
                Dim maxChannels As Int32 = _channelsEnabled - 1
                For i = 0 To maxScans
                    For j = 0 To maxChannels
                        buffer.SetValue(qList(j).Dequeue(), cnt)
                        cnt += 1
                    Next
                Next
                channelsRead = i
                Return channelsRead
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Public ReadOnly Property IsRunning() As Boolean _
               Implements IDevice.IsRunning
            Get
                Return _Running
            End Get
        End Property

        Public ReadOnly Property BaseClockFrequency() As Double _
               Implements IDevice.BaseClockFrequency
            Get
                Return _BaseClockFrequency
            End Get
        End Property

        Public ReadOnly Property BurstRateDivider() As List(Of Double) _
               Implements IDevice.BurstRateDivider
            Get
                ' Index 0 is the burst divisor y and index 1 is the counter divisor x.
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

        Public Property NewDataMinimum() As Integer Implements IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(ByVal val As Integer)
                _newDataMinimum = val
            End Set
        End Property

        Public ReadOnly Property ChannelsEnabled As Integer
            Get
                ' Reading this property recounts the enabled channels. The count is stored in
                ' _channelsEnabled, the divisor ProcessBinaryData uses to split the stream, only
                ' while not acquiring, so a running stream keeps its divisor.
                Dim enabled As Integer = 0
                For i As Int32 = 0 To Me.Channels.Count - 1
                    If Me.Channels(i).Enabled = True Then
                        enabled += 1
                    End If
                Next i
                If Not _acquiring Then _channelsEnabled = enabled
                Return enabled
            End Get
        End Property

#End Region

#Region "Methods"

        Public Function Connect() As StartResultCode

            Try
                _Connection.Connect()
                If _Connection.IsConnected = True Then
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
                If _Connection.IsConnected = False Then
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

                Dim echoFound As Boolean = False
                Dim _outstring As String
                Dim _instring As String
                Dim sw As Stopwatch
                Dim dataElements As Int32
                Dim _newSampleRate As Double

                'initialize so reattempts work as expected
                _headIndex = 0
                _interleavedTailIndex = 0
                _availableScans = 0
                _currentWrapCount = 0
                _previousWrapCount = 0
                _asciData = ""

                ResetChannels()

                ' The enabled channels are counted first, so the dividers and the channel count
                ' sent by SetUpScanList fit them. With none enabled, DeriveClockDividers returns
                ' -1 and the previous dividers stay in _ClockDivider.
                _channelsEnabled = ChannelsEnabled
                _newSampleRate = DeriveSampleRate(_SampleRate)

                If _Connection.IsConnected = False Then
                    _Connection.Connect()
                End If

                ' clear any cruft that might in the buffer from a previous conncetion
                If DirectCast(_Connection, IConnectionIO).Available > 0 Then
                    Dim inBufferAvail As Int32 = DirectCast(_Connection, IConnectionIO).Available
                    Dim br(inBufferAvail - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(br, 0, inBufferAvail)
                End If

                dataElements = GetCalConstants()

                If dataElements < 0 Then
                    Start = StartResultCode.GeneralFailure
                    Exit Function
                End If

                dataElements = SetUpScanList()
                If (dataElements >= 0) Then
                    _channelsEnabled = dataElements
                Else
                    Start = StartResultCode.GeneralFailure
                    Exit Function
                End If

                dataElements = SetCounterOnDevice(_SampleRate)
                If dataElements < 0 Then
                    Start = StartResultCode.GeneralFailure
                    Exit Function
                End If

                ' Set buffer to 1 million samples per channel
                dataElements = _channelsEnabled * DEFAULT_DATA_BUFFER_SIZE

                ReDim _DataBuffer(dataElements - 1)

                System.Threading.Thread.Sleep(100)

                ' Cleared again after the buffer is reallocated, so the indices match the new
                ' array.
                _headIndex = 0
                _interleavedTailIndex = 0
                _currentWrapCount = 0
                _availableScans = 0

                ' Start does not return until the device echoes "S1". Bytes are read one at a
                ' time, and the partial echo is cleared whenever it stops matching the start of
                ' "S1".
                _outstring = Chr(0) & "S1"
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(_outstring), 0, Len(_outstring))

                _outstring = "S1"
                Dim inBuffer(0) As Byte

                _instring = ""
                sw = New Stopwatch
                sw.Start()
                ' The echo is awaited up to 10 s; without it the start has failed.
                Do Until echoFound = True Or sw.ElapsedMilliseconds >= COMMAND_TIMEOUT
                    System.Threading.Thread.Sleep(5)
                    If DirectCast(_Connection, IConnectionIO).Available > 0 Then
                        Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, 1)
                        _instring += System.Text.Encoding.ASCII.GetString(inBuffer)
                        If _instring = _outstring Then
                            echoFound = True
                        End If
                        For i As Int32 = 0 To Len(_instring) - 1
                            If _instring.Substring(0) <> _outstring.Substring(0, Len(_instring)) Then
                                _instring = ""
                            End If
                        Next
                    End If
                Loop
                If Not echoFound Then Return StartResultCode.GeneralFailure

                ' _acquiring is set only after the echo. Until then OnNewData ignores incoming
                ' bytes, so the configuration replies are consumed by the polling reads above and
                ' are not decoded as samples.
                _acquiring = True
                _Running = True
                Start = StartResultCode.Success
            Catch ex As Exception
                Start = StartResultCode.GeneralFailure
            End Try

        End Function

        Public Sub [Stop]() Implements IDevice.Stop


            ' Stop sends the stop command and waits 100 ms, then discards what arrived. _acquiring
            ' is still True during that wait, so OnNewData may decode samples that come in
            ' meanwhile.
            Dim cmd As String = Chr(0) & "T" & "0"

            If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))

                System.Threading.Thread.Sleep(100)

                If DirectCast(_Connection, IConnectionIO).Available > 0 Then
                    Dim dataElements As Int32 = DirectCast(_Connection, IConnectionIO).Available
                    Dim inBuffer(dataElements) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If
            Else

                ' This throws before the flags are cleared, so IsRunning stays True.
                Throw New NotImplementedException()

            End If

            _acquiring = False
            _Running = False

        End Sub

        Protected Overridable Sub OnNewData(ByVal sender As Object,
                                            ByVal e As System.EventArgs)
            ' Events that arrive outside acquisition leave their bytes in the connection for
            ' Start's polling reads.
            If _acquiring = True Then
                Dim n As Int32 = ProcessBinaryData()
            End If
        End Sub

        Protected Overridable Sub OnGap(ByVal sender As Object,
                                            ByVal e As System.EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

#End Region

#Region "Functions"

        Private Function ResetChannels() As Integer

            Try
                _scanList.Clear()

                For Each ch As IChannel In _Channels
                    If TypeOf ch Is DI718AnalogVoltageIn Then
                        DirectCast(ch, DI718AnalogVoltageIn)._HeadIndex = 0
                        DirectCast(ch, DI718AnalogVoltageIn)._TailIndex = 0
                        DirectCast(ch, DI718AnalogVoltageIn)._CurrentWrapCount = 0
                        DirectCast(ch, DI718AnalogVoltageIn)._PreviousWrapCount = 0
                        DirectCast(ch, DI718AnalogVoltageIn)._Available = 0

                    ElseIf TypeOf ch Is DI718Digital Then

                        DirectCast(ch, DI718Digital)._HeadIndex = 0
                        DirectCast(ch, DI718Digital)._TailIndex = 0
                        DirectCast(ch, DI718Digital)._CurrentWrapCount = 0
                        DirectCast(ch, DI718Digital)._PreviousWrapCount = 0
                        DirectCast(ch, DI718Digital)._Available = 0

                    End If
                Next ch

                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function

        Private Function GetSerialNumberOverUsb() As String

            ' clear the incoming serial buffer
            DirectCast(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

            ' request the serial number
            DirectCast(_Connection, UsbConnection)._SerialPort.Write(Chr(0) & "N0")

            Dim sw As New Stopwatch
            sw.Start()

            Do Until DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead >= 6

                System.Threading.Thread.Sleep(10)

            Loop

            sw.Stop()

            Dim sn As String = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' The reply holds "N0", then 8 serial characters, then 2 flag characters. Only "00"
            ' clears _PGHFlag. Any parse failure returns an empty string.
            If Len(sn) >= 12 Then

                Try
                    Dim idx As Int32 = sn.IndexOf("N0")
                    Dim pgh As String = sn.Substring(idx + 10, 2)
                    If pgh = "00" Then
                        _PGHFlag = False
                    Else
                        _PGHFlag = True
                    End If
                    sn = sn.Substring(idx + 2, 8)

                Catch ex As Exception

                    sn = ""

                End Try

            Else

                sn = ""

            End If

            Return sn

        End Function

        Private Function GetSerialNumber() As String


            Try


                ' clear any cruft out of the in buffer
                Dim inBufferCntAvail As Int32 = DirectCast(_Connection, IConnectionIO).Available
                If inBufferCntAvail > 0 Then
                    Dim buffer(inBufferCntAvail - 1) As Byte            'the (-1 is there to allow for 0 indexing
                    DirectCast(_Connection, IConnectionIO).Read(buffer, 0, inBufferCntAvail)
                End If

                Dim cmd As String
                Dim commandBytes As Byte()
                Dim sw As Stopwatch

                cmd = Chr(0) & "N0"

                commandBytes = System.Text.Encoding.ASCII.GetBytes(cmd)

                'write the message
                DirectCast(_Connection, IConnectionIO).Write(commandBytes, 0, Len(cmd))

                'create a timer
                sw = New Stopwatch
                sw.Start()
                ' Connect and SerialNumber wait here up to 10 s for at least 12 bytes.
                Do Until DirectCast(_Connection, IConnectionIO).Available >= 12 Or sw.ElapsedMilliseconds >= COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop

                ' stop the timer
                sw.Stop()

                ' create a buffer of the apporiate size
                inBufferCntAvail = DirectCast(_Connection, IConnectionIO).Available
                Dim snBuffer(inBufferCntAvail - 1) As Byte

                ' read the buffer
                DirectCast(_Connection, IConnectionIO).Read(snBuffer, 0, inBufferCntAvail)

                Dim sn() As Byte


                ' When the signature or the 8 bytes are missing, sn is Nothing. Encoding.GetString
                ' then throws ArgumentNullException, which is rethrown to the caller.
                sn = GetBytesAfterSignature(snBuffer, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)


                ' convert from ascii to string
                cmd = System.Text.Encoding.ASCII.GetString(sn)

                Return cmd

            Catch ex As Exception

                Throw ex

            End Try

        End Function

        ''' <summary>
        ''' Returns length bytes starting offset bytes after the last byte of signature, or Nothing
        ''' when the buffer is too short. Example: "xN012345678" with signature "N0" and offset 0
        ''' matches at index 2, so the copy starts at 3 and gives "12345678".
        ''' </summary>
        Private Shared Function GetBytesAfterSignature(inBuffer() As Byte,
                                                       signature() As Byte,
                                                       offset As Integer,
                                                       length As Integer) As Byte()

            Try
                Dim indexMatchCount As Int32 = 0
                Dim sig As Byte = signature(0)
                Dim sigMatch As Boolean = False
                Dim returnBuffer(length - 1) As Byte

                For idx As Int32 = 0 To Enumerable.Count(Of Byte)(inBuffer) - 1
                    If sig = inBuffer(idx) Then
                        sigMatch = True
                        indexMatchCount += 1
                        If indexMatchCount = signature.Length Then
                            indexMatchCount = idx
                            Exit For
                        Else
                            sig = signature(indexMatchCount)
                        End If
                    ElseIf sigMatch = True Then
                        sigMatch = False
                        sig = signature(0)
                    End If
                Next
                ' Without a full match, indexMatchCount still holds the partial count, so the copy
                ' starts near the front of the buffer instead of returning Nothing.
                indexMatchCount += offset + 1         'offset and +1 allows calllers to specify start of data after the end of the sig
                If Enumerable.Count(Of Byte)(inBuffer) >= indexMatchCount + length Then
                    System.Buffer.BlockCopy(inBuffer, indexMatchCount, returnBuffer, 0, length)
                Else
                    returnBuffer = Nothing
                End If
                Return returnBuffer
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        Private Function DeriveSampleRate(_DesiredSampleRate As Double) As Double

            Try
                DeriveClockDividers(_DesiredSampleRate)
                ' This scan rate uses the dividers just derived. Example with 1 channel, no storage
                ' and dividers (15, 8): 14400 / (16 * (1 + 8)) = 100. The _SampleRate field is
                ' overwritten here, not only returned.
                _SampleRate = _BaseClockFrequency /
                         ((_ClockDivider(0) + 1) * ((_channelsEnabled + _StorageEnabled) + _ClockDivider(1)))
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
        ''' Returns 0 after loading all eight constants. It returns -1 when the reply is shorter
        ''' than 53 characters or cannot be parsed, and then Start fails.
        ''' </summary>
        Private Function GetCalConstants() As Integer

            Dim dataElements As Int32 = DirectCast(_Connection, IConnectionIO).Available
            If dataElements > 0 Then
                Dim inBuffer(dataElements - 1) As Byte
                Dim cnt As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
            End If

            Dim _instring As String
            Dim _outstring As String

            _outstring = Chr(0) & "E0728"
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(_outstring), 0, Len(_outstring))

            Dim sw As New Stopwatch
            sw.Start()

            Do While (DirectCast(_Connection, IConnectionIO).Available < 5) And
                 sw.ElapsedMilliseconds < COMMAND_TIMEOUT

                ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                System.Threading.Thread.Sleep(10)

            Loop

            ' stop the timer
            sw.Stop()

            dataElements = DirectCast(_Connection, IConnectionIO).Available
            ' With 0 bytes available this declares an empty array and reads nothing. The empty
            ' reply then fails the length check below.
            If dataElements >= 0 Then
                Dim inBuffer(dataElements - 1) As Byte
                Dim cnt As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
            End If

            _outstring = Chr(0) & "Y0010"
            DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(_outstring), 0, Len(_outstring))

            ' Stopwatch.Start resumes without clearing, so this 10 second limit includes the time
            ' already spent in the first wait.
            sw.Start()
            Do While (DirectCast(_Connection, IConnectionIO).Available < 53) And
                     sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                System.Threading.Thread.Sleep(10)
            Loop
            ' stop the timer
            sw.Stop()

            ' Read the calibration constants
            dataElements = DirectCast(_Connection, IConnectionIO).Available
            Dim CalConstantsBuffer() As Byte
            If dataElements >= 0 Then
                ReDim CalConstantsBuffer(dataElements - 1)
                Dim cnt As Int32 = DirectCast(_Connection, IConnectionIO).Read(CalConstantsBuffer, 0, dataElements)
                _instring = System.Text.Encoding.ASCII.GetString(CalConstantsBuffer)
            Else
                _instring = ""
            End If

            If Len(_instring) >= 53 Then
                Try
                    ' The reply is located by its "Y0010" echo. The 47 characters after it are 16
                    ' two-digit hex tokens with single spaces between them, since 16 * 2 + 15 =
                    ' 47.
                    Dim idx As Int32 = _instring.IndexOf("Y0010")
                    Dim rs As String = _instring.Substring(idx + 6, 47)
                    Dim s() As String
                    s = Split(rs, " ")

                    ' Each constant takes two tokens with the second token as the high byte.
                    ' Channel n uses s(2n + 1) followed by s(2n). Example: s(0) = "00" and s(1) =
                    ' "40" give &H4000 = 16384, and 16384 / 32768 = 0.5.
                    _instring = "&H" & s(1) & s(0)
                    _CalConstant(0) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(3) & s(2)
                    _CalConstant(1) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(5) & s(4)
                    _CalConstant(2) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(7) & s(6)
                    _CalConstant(3) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(9) & s(8)
                    _CalConstant(4) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(11) & s(10)
                    _CalConstant(5) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(13) & s(12)
                    _CalConstant(6) = CInt(_instring) / 32768           'This in from a signed DT factory int

                    _instring = "&H" & s(15) & s(14)
                    _CalConstant(7) = CInt(_instring) / 32768           'This in from a signed DT factory int
                Catch ex As Exception
                    Return -1
                End Try
            Else
                Return -1
            End If

            Return 0

        End Function

        Private Function SetUpScanList() As Integer

            Try
                Dim dataElements As Int32 = 0
                Dim scanListElement As String = ""
                _scanList.Clear()

                Dim cmd As String = Chr(0) & "L" & "00"

                For Each channel As IChannel In _Channels

                    ' add the channel if it is enabled
                    If channel.Enabled = True Then

                        ' Every enabled channel joins _scanList even when it yields no element.
                        ' The returned count therefore includes it, and ProcessBinaryData expects
                        ' a sample slot for it.
                        _scanList.Add(channel)

                        scanListElement = GetScanlistElement(channel)

                        If scanListElement.Length > 0 Then

                            If (scanListElement = "-1") Then

                                Return -1

                            End If

                            cmd &= scanListElement

                        End If
                    End If
                Next channel

                cmd &= Chr(0)


                ' clear any cruft out of the in buffer
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                If dataElements > 0 Then
                    Dim inBuffer(dataElements - 1) As Byte            'the (-1 is there to allow for 0 indexing
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                ' The command already begins with Chr(0), so the bytes sent start with two Chr(0)
                ' characters.
                Dim outCmd As String = Chr(0) & cmd

                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(outCmd), 0, Len(outCmd))
                ' create a timer
                Dim sw As New Stopwatch
                sw.Start()
                ' The expected reply length is the command length minus 2. Example: 2 channels
                ' give 1 + 3 + 8 + 1 = 13 characters, so the wait is for 11 bytes.
                Do While (DirectCast(_Connection, IConnectionIO).Available < cmd.Count() - 2) And
                       sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop
                ' stop the timer
                sw.Stop()

                ' create a buffer of the apporiate size
                dataElements = DirectCast(_Connection, IConnectionIO).Available

                ' read the buffer
                If dataElements >= 0 Then
                    Dim inBuffer(dataElements - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                ' Set to only read enabled channels
                cmd = Chr(0) & "C" & _channelsEnabled.ToString("X2")
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                sw.Restart()
                Do While (DirectCast(_Connection, IConnectionIO).Available < 3) And
                         sw.ElapsedMilliseconds < COMMAND_TIMEOUT

                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)


                Loop

                ' stop the timer
                sw.Stop()

                ' create a buffer of the apporiate size
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                ' read the buffer
                If dataElements >= 0 Then
                    Dim inBuffer(dataElements - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                ' Start copies this count into _channelsEnabled.
                Return _scanList.Count

            Catch ex As Exception

                Return -1

            End Try

        End Function

        ''' <summary>
        ''' The _SampleRate parameter is not read. The values sent come from the dividers
        ''' DeriveClockDividers stored. Returns 0 once both commands are written and -1 on an
        ''' exception.
        ''' </summary>
        Private Function SetCounterOnDevice(ByVal _SampleRate As Double) As Integer

            Try
                Dim dataElements As Int32
                Dim cmd As String

                ' clear any cruft out of the in buffer
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                If dataElements > 0 Then
                    Dim inBuffer(dataElements - 1) As Byte            'the (-1 is there to allow for 0 indexing
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                Dim sw As New Stopwatch

                'Program the device
                cmd = Chr(0) & "X" & CInt(_ClockDivider(0)).ToString("X2")
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                sw.Start()
                Do While (DirectCast(_Connection, IConnectionIO).Available < 3) And
                         sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop
                ' stop the timer
                sw.Stop()
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                ' read the buffer
                If dataElements >= 0 Then
                    Dim inBuffer(dataElements - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                'Program the device
                cmd = Chr(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                ' Stopwatch.Start resumes without clearing, so this 10 second limit includes the
                ' time used by the previous wait.
                sw.Start()
                Do While (DirectCast(_Connection, IConnectionIO).Available < 5) And
                         sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop
                ' stop the timer
                sw.Stop()
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                ' read the buffer
                If dataElements >= 0 Then
                    Dim inBuffer(dataElements - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                Return 0

            Catch ex As Exception
                Return -1
            End Try

        End Function

        Private Function SetCounterOnDeviceOverUsb(ByVal _SampleRate As Double) As Integer

            Try
                Dim dataElements As Int32
                Dim cmd As String

                ' clear any cruft out of the in buffer
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                If dataElements > 0 Then
                    Dim inBuffer(dataElements - 1) As Byte            'the (-1 is there to allow for 0 indexing
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                End If

                Dim sw As New Stopwatch

                'Program the device
                cmd = Chr(0) & "X" & CInt(_ClockDivider(0)).ToString("X2")
                DirectCast(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
                sw.Start()
                Do While (DirectCast(_Connection, IConnectionIO).Available < 3) And
                         sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop
                ' stop the timer
                sw.Stop()
                dataElements = DirectCast(_Connection, IConnectionIO).Available
                ' read the buffer
                If dataElements >= 0 Then
                    Dim inBuffer(dataElements - 1) As Byte
                    Dim inBufferCount As Int32 = DirectCast(_Connection, IConnectionIO).Read(inBuffer, 0, dataElements)
                    cmd = System.Text.Encoding.ASCII.GetString(inBuffer)
                Else
                    cmd = ""
                End If

                'Program the device
                cmd = Chr(0) & "M" & CInt(_ClockDivider(1)).ToString("X4")
                DirectCast(_Connection, UsbConnection)._SerialPort.Write(cmd)
                sw.Restart()
                Do While (DirectCast(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And
                         sw.ElapsedMilliseconds < COMMAND_TIMEOUT
                    ' wait for threshold to be met, the sleep controls polling frewuency (lower value faster polling, but higher CPU consumption)
                    System.Threading.Thread.Sleep(10)
                Loop
                ' stop the timer
                sw.Stop()
                cmd = DirectCast(_Connection, UsbConnection)._SerialPort.ReadExisting()

                Return 0

            Catch ex As Exception
                Return -1
            End Try

        End Function

        Private Function ProcessBinaryData() As Integer

            Dim cntr As Int32 = 0
            Dim interleavedHeadIndex As Int32 = _headIndex
            Dim numElements As Int32 = 0
            Dim pos As Int32 = 0
            Dim NewDataArgs As NewDataEventArgs = New NewDataEventArgs
            Dim GapArgs As GapEventArgs = New GapEventArgs

            Try
                Dim chIdx As Int32 = 0

                If _channelsEnabled > 0 Then

                    ' Process the incoming binary buffer into a data buffer for each channel

                    ' Determine whether there is enough data to process.

                    ' Derive how many scans are in the incoming stream
                    Dim scans As Int32 = ((DirectCast(_Connection, IConnectionIO).Available) \
                                          (2 * _channelsEnabled))

                    ' Each scan returns 1 interleaved sample for each channel
                    Dim chInBuffer As Int32 = scans * _channelsEnabled

                    ' determine available space in _DataBuffer (ignoring the "gap"
                    Dim buffSpaceBeforeTop As Int32 = _DataBuffer.Count - _headIndex

                    If scans < 1 Then

                        'Not enough data to process.
                        Return 0

                    End If

                    SyncLock Me

                        Dim inbuffer(2 * chInBuffer - 1) As Byte
                        DirectCast(_Connection, IConnectionIO).Read(inbuffer, 0, (2 * chInBuffer))

                        ' Since we are dealing with multiple channels in interleaved mode, the head index takes us to the next slot for the next channel.
                        ' ( Lengths and indexes should always be computed at scans * _channelsEnabled since that is the interleaved 'stream'.
                        pos = (2 * ((chInBuffer) - 1))
                        ' Each pass decodes one two-byte sample, low byte at ptr and high byte at
                        ' ptr + 1. The sample's interleaved index decides which channel it belongs
                        ' to. With 3 channels, index 7 is slot 7 Mod 3 = 1 of scan 7 \ 3 = 2.
                        For ptr As Integer = 0 To pos Step 2


                            ' the next statement makes sure that the expected crititcal fraaming byte is on track, if not the data needs to be thrown away because there is a gap in the stream
                            If (interleavedHeadIndex Mod _channelsEnabled) = 0 Then
                                ' the head is at the start so it must have  a byte value that was origianlly encoded as an even value (so the LSD will be sent as a zero value
                                If ((inbuffer(ptr) Mod 2) = 1) Then
                                    GapArgs.Position = interleavedHeadIndex
                                    ' Gap is raised inside SyncLock Me, so its handlers run while
                                    ' this lock is held. A handler that waits on another thread
                                    ' that needs the same lock will deadlock.
                                    RaiseEvent Gap(Me, GapArgs)
                                End If
                            Else
                                ' the head is at a position other than 0, so it must have  a byte value that was originally encoded as an odd value ( so the LSD will be sent as a 1 value
                                If ((inbuffer(ptr) Mod 2) = 0) Then
                                    GapArgs.Position = interleavedHeadIndex
                                    RaiseEvent Gap(Me, GapArgs)
                                End If
                            End If

                            ' _scanList has the same order as the scan list sent in SetUpScanList.
                            ' Number is used as an index into _Channels, which relies on each
                            ' channel's number matching its list position as set in the
                            ' constructor.
                            chIdx = _scanList(interleavedHeadIndex Mod _channelsEnabled).Number

                            If TypeOf _Channels(chIdx) Is DI718AnalogVoltageIn Then

                                Dim chan As DI718AnalogVoltageIn = DirectCast(_Channels(chIdx), DI718AnalogVoltageIn)

                                ' extract the 14 bits that are the value of the nth channel

                                _DataBuffer(interleavedHeadIndex) = CShort(CSng((&H2000 - ((CInt(inbuffer(ptr + 1) And &HFE) << 6) Or
                                (CInt(inbuffer(ptr) And &HFE) >> 1))) * _CalConstant(chIdx)))
                                ' Each channel buffer holds one value per scan. The per-channel
                                ' index is the interleaved index divided by the channel count.
                                chan._ChannelBuffer(interleavedHeadIndex \ _channelsEnabled) = _DataBuffer(interleavedHeadIndex)
                                numElements = (interleavedHeadIndex \ _channelsEnabled) + 1
                                ' The per-channel head wraps at 1,000,000 because Start sizes
                                ' _DataBuffer at 1,000,000 samples per enabled channel.
                                If (numElements) >= DEFAULT_DATA_BUFFER_SIZE Then
                                    numElements = 0
                                End If
                                chan._HeadIndex = numElements

                                If chan._TailIndex = chan._HeadIndex Then
                                    chan._TailIndex += 1
                                    ' Each channel's tail wraps at 1,000,000, as its head does.
                                    If chan._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        chan._TailIndex = 0
                                    End If
                                End If
                                interleavedHeadIndex = Interlocked.Increment(interleavedHeadIndex)

                                If interleavedHeadIndex >= _DataBuffer.Length Then
                                    interleavedHeadIndex = 0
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
                                End If

                            ElseIf TypeOf _Channels(chIdx) Is DI718Digital Then

                                Dim chan As DI718Digital = DirectCast(_Channels(chIdx), DI718Digital)

                                ' extract the digital value

                                _DataBuffer(interleavedHeadIndex) = CShort((inbuffer(ptr + 1) And &HFE) Or
                                (CInt(inbuffer(ptr) And &H80) >> 7))
                                chan._ChannelBuffer(interleavedHeadIndex \ _channelsEnabled) = _DataBuffer(interleavedHeadIndex)
                                numElements = (interleavedHeadIndex \ _channelsEnabled) + 1
                                If (numElements) >= DEFAULT_DATA_BUFFER_SIZE Then
                                    numElements = 0
                                End If
                                chan._HeadIndex = numElements

                                If chan._TailIndex = chan._HeadIndex Then
                                    chan._TailIndex += 1
                                    If chan._TailIndex >= DEFAULT_DATA_BUFFER_SIZE Then
                                        chan._TailIndex = 0
                                    End If
                                End If

                                interleavedHeadIndex = Interlocked.Increment(interleavedHeadIndex)

                                If interleavedHeadIndex >= _DataBuffer.Length Then
                                    interleavedHeadIndex = 0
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
                                End If

                            Else
                                ' An unknown channel type ends the batch here, before _headIndex
                                ' is stored. The bytes already read are gone, and the samples
                                ' written in this call are overwritten by the next batch.
                                Throw New NotSupportedException
                            End If
                        Next ptr


                        ' Store the new head index
                        _headIndex = interleavedHeadIndex

                        ' Check to see if the head has reached the tail.  If so, increment the tail.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1
                            'Check to see if the _interleavedTailIndex reached the end of the buffer.  If so, reset it to the beginning.
                            If _interleavedTailIndex >= _DataBuffer.Length Then
                                _interleavedTailIndex = 0
                            End If
                        End If


                    End SyncLock

                    ' Determine whether some or all of the data should be exposed

                    'Find out how many scans are currently available
                    SyncLock Me
                        _availableScans = CalculateAvailableScans()
                    End SyncLock

                    ' With the default minimum of 0, NewData is raised after every batch that held
                    ' at least one full scan.
                    If _availableScans >= _newDataMinimum Then
                        NewDataArgs.ChannelsEnabled = _channelsEnabled
                        NewDataArgs.Scans = _availableScans
                        RaiseEvent NewData(Me, NewDataArgs)
                    End If

                    ' The return value counts samples consumed, not bytes. It is 0 when there are
                    ' no channels or less than one scan, and -1 on any exception.
                    Return chInBuffer

                    'EndOf channelsEnabled > 0
                Else

                    cntr = 0

                End If

                Return cntr

            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Returns the unread scans per channel, counted from the interleaved tail to the head and
        ''' allowing for buffer laps. It returns 0 when no channels are enabled. It returns -1 for a
        ''' negative count, when the previous lap count is ahead of the current one, or on an
        ''' exception.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer

            ' The head index tells us where the last value was written.  The interleaved tail tells us where the last value was read. 
            ' Although the head and tail may be in the same lap of the loop we need to be able to compute the amount of data that has been placed in
            ' the the data buffer but not yet consumed.

            ' NOTE: this routine assumes that IChannel.Enabled and _channelsEnabled have alrady been set and that other
            '       housekeeping have been calculated and verified.

            Dim isAvail, scanHt As Int32
            Dim storeDiv As Int32 = 0
            Dim tailHeadDelta As Int32 = 0
            Dim temp As String

            Try

                If _channelsEnabled = 0 Then
                    ' check to make sure at least 1 scan is active
                    Return 0
                Else
                    If _channelsEnabled < 0 Then

                        Return (-1)
                    End If

                End If

                ' Each Case compares _previousWrapCount against the current lap count. Because
                ' Select Case takes the first Case that matches, "more than one lap behind" has to
                ' be tested before "one lap behind".
                Select Case _previousWrapCount

                    Case _currentWrapCount

                        ' The same number of laps around the buffer: the scans between tail and head are available

                        tailHeadDelta = _headIndex - _interleavedTailIndex

                        'The _channelsEnabled applies to all front panel subunits.
                        storeDiv = (tailHeadDelta) \ (_channelsEnabled)

                        If storeDiv < 0 Then
                            storeDiv = 0
                        End If

                        scanHt = storeDiv

                        Return scanHt

                    Case Is < _currentWrapCount - 1

                        'In this case the head has lapped the tail more than once, so the whole buffer is available.

                        storeDiv = DEFAULT_DATA_BUFFER_SIZE

                        If storeDiv < 0 Then
                            storeDiv = 0
                        End If

                        isAvail = storeDiv

                        Return isAvail

                    Case Is < _currentWrapCount
                        'In this case the head has lapped the tail once.

                        If _headIndex >= _interleavedTailIndex Then

                            Return DEFAULT_DATA_BUFFER_SIZE

                        End If

                        ' The backslash binds tighter than the minus, so this is 1,000,000 -
                        ' ((tail - head) \ channels). Example with 3 channels: tail 2,999,400 and
                        ' head 300 give 1,000,000 - 999,700 = 300 scans. That equals the 600
                        ' samples from tail to end plus the 300 before head, divided by 3.
                        storeDiv = DEFAULT_DATA_BUFFER_SIZE - (_interleavedTailIndex - _headIndex) \ _channelsEnabled

                        If storeDiv < 0 Then
                            storeDiv = 0
                        End If

                        Return storeDiv

                End Select


                Return (-1)

            Catch ex As Exception

                temp = ex.Message

                Return (-1)

            End Try

        End Function

        ''' <summary>
        ''' Searches burst divisor y from 0 or 13 up to 255. For each y it takes the nearest counter
        ''' divisor x and keeps the pair whose rate is closest to the target, stopping early on an
        ''' exact match. Results go to _ClockDivider(0) = y and _ClockDivider(1) = x. On -1 the
        ''' previous dividers are kept.
        ''' </summary>
        Private Function DeriveClockDividers(_SampleRate As Double) As Integer

            ' derive the values for the divisors for the 2 clocks that control sample timing

            Try
                ' A rate of 0 passes this check. The division then gives infinity, CInt throws
                ' OverflowException, and -1 comes back through the catch.
                If (_SampleRate < 0) Or (_channelsEnabled < 1) Then
                    ' shoud be at least 1 channel active at this point
                    Return -1
                End If

                Dim y As Int32 = 0                          ' burst divisor
                Dim x As Int32 = 0                          ' counter divisor
                Dim yEstimate As Double = 0                 ' first estimate of the burst divisor
                ' minDelta starts at the base clock frequency, so the first candidate is taken
                ' unless it is at least that far off.
                Dim minDelta As Double = _BaseClockFrequency ' used to keep track of min delta so far
                Dim xOpt As Int32 = 0                       ' x value that provides best fit
                Dim yOpt As Int32 = 0                       ' y value that provides best fit
                Dim delta As Double = 0                     ' used to keep track of how close a value is to the desired result
                Dim rate As Double = 0                      ' rate produced by the current divisors

                ' The estimate assumes x = 0. It only decides whether y may go below 13, which is
                ' also allowed when _PGHFlag is set.
                yEstimate = _BaseClockFrequency / _SampleRate / (_channelsEnabled + _StorageEnabled + x) - 1

                If _PGHFlag Or yEstimate < 13 Then

                    For y = 0 To 255
                        x = CInt(Math.Round(_BaseClockFrequency / _SampleRate / (y + 1) - (_channelsEnabled + _StorageEnabled)))
                        ' x is capped at 32767. Past that point the chosen rate can no longer
                        ' reach very low targets.
                        If x > 32767 Then
                            x = 32767
                        ElseIf x < 0 Then
                            x = 0
                        End If
                        rate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + x) * (y + 1))
                        delta = Math.Abs(rate - _SampleRate)
                        If delta < minDelta Then
                            minDelta = delta
                            xOpt = x
                            yOpt = y
                        End If
                        If minDelta = 0 Then
                            Exit For
                        End If
                    Next

                Else

                    ' Example with 1 channel, no storage and a target of 100: the estimate is
                    ' 14400 / 100 - 1 = 143, so y starts at 13. At y = 15, x = round(144 / 16 - 1)
                    ' = 8, and the rate is 14400 / (9 * 16) = 100 exactly, so the search stops.
                    For y = 13 To 255
                        x = CInt(Math.Round(_BaseClockFrequency / _SampleRate / (y + 1) - (_channelsEnabled + _StorageEnabled)))
                        If x > 32767 Then
                            x = 32767
                        ElseIf x < 0 Then
                            x = 0
                        End If
                        rate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + x) * (y + 1))
                        delta = Math.Abs(rate - _SampleRate)
                        If delta < minDelta Then
                            minDelta = delta
                            xOpt = x
                            yOpt = y
                        End If
                        If minDelta = 0 Then
                            Exit For
                        End If
                    Next

                End If

                _ClockDivider(0) = yOpt
                _ClockDivider(1) = xOpt

                Return 0

            Catch ex As Exception

                Return (-1)

            End Try

        End Function

        Private Function GetScanlistElement(ByVal _channel As IChannel) As String

            ' ScanList Element Construction
            '
            '   Bits 15-12: Channel type 0 = Analog; A = Pulse rate count; B = Pulse width output;
            '               C = Pulse Frequency Measurement; D = Pulse width input; F = Digital input
            '   Bits 11-10: Reserved for future use
            '          9:   Differential/single ended - 0 = single ended, 1 = differential
            '    Bits 8-6:  current gain 
            '          5:   current input/reset output
            '          4:   current open/closed
            '   Bits 3-0:   Channel Number  0 = Analog 1 - 8; A = PCR 1 - 4; B = PWM 1 - 4; 
            '                               C = Frequency 1 - 4; D = PWI 1 - 4; F = Di

            Try
                Dim scanListElement As Int32 = 0

                If TypeOf _channel Is DI718AnalogVoltageIn Then

                    ' cast the _channel to the type
                    Dim ch As DI718AnalogVoltageIn = DirectCast(_channel, DI718AnalogVoltageIn)

                    If ch.InputConfiguration = InputConfiguration.Differential Then
                        scanListElement = &HF000
                    Else
                        scanListElement = &HE000
                    End If

                    ' Example: single-ended, gain index 1, channel 3 gives &HE000 Or &H100 Or 3 =
                    ' &HE103, which is sent as "E103".
                    scanListElement = scanListElement Or (ch._GainIndex << 8)
                    scanListElement = scanListElement Or (ch.Number)

                ElseIf TypeOf _channel Is DI718Digital Then

                    ' The digital channel always uses this fixed element.
                    scanListElement = &HF010

                Else

                    ' An empty result means nothing is appended to the scan list command for this
                    ' channel.
                    Return ""

                End If

                Return scanListElement.ToString("X4")

            Catch ex As Exception

                Return ""

            End Try

        End Function
#End Region

    End Class

End Namespace
