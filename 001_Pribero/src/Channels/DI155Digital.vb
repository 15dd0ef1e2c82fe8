' Defines the DI-155 digital input and output channels. The input channel reads Int16 samples from
' a ring buffer. GetData polls CalculateAvailablePoints under a lock on the device, copies up to
' the end of the buffer and then from its start when the data wraps, moves _tailIndex forward and
' reports the read position back to the device. The output channel sends a single value to the
' device connection as an ASCII "D" command. On both classes, setting SampleRate writes the rate
' to the input channels in slots 0 to 6 by position, and reading it returns the nearest rate the
' decimation limits allow.
Imports Pribero.Devices
Imports Pribero.Connections

Namespace Channels
''' <summary>
''' Digital input channel. Samples come from _channelBuffer, and its position and lap fields decide
''' how many samples can be read.
''' </summary>
Public Class DI155DigitalIn
    Implements IDigital
    Implements IIn

    ''' <summary>
    ''' Owning device. It also serves as the lock object for the buffer state, and its Channels list
    ''' is indexed by slot position.
    ''' </summary>
    Private _Device As IDevice
    Private _Enabled As Boolean

    Friend _Number As Integer

    Private _AcquisitionMethod As OversamplingMethod

    Private _OverSamplingFactor As Double

    Private _UnitsRange As New Range(Of Double)

    Private _InputLevel As New Range(Of Double)

    Private _InputRange As New Range(Of Double)

    Private _inputRangeList As New System.Collections.Generic.List(Of Range(Of Double))


    Private _DataRange As New Range(Of Double)

    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' Ring buffer of DEFAULT_DATA_BUFFER_SIZE samples. GetData reads from it starting at
    ''' _tailIndex.
    ''' </summary>
    Friend _channelBuffer As Int16()
    Friend _channelQueue As Queue
    ''' <summary>
    ''' Position just past the last written sample. This code only reads it; it is Friend so the
    ''' filling side can move it.
    ''' </summary>
    Friend _headIndex As Integer = 0
    ''' <summary>
    ''' Next sample to read. GetData advances it and sets it back to 0 when a read reaches the end
    ''' of the buffer.
    ''' </summary>
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' Laps completed by the writer, compared with _previousWrapCount. Their difference picks the
    ''' formula in CalculateAvailablePoints.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    ''' <summary>
    ''' Laps completed by the reader. It is brought level with _currentWrapCount when a read crosses
    ''' or reaches the end of the buffer.
    ''' </summary>
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Requested rate, written by the SampleRate setter of any channel. The getter turns it into an
    ''' achievable rate.
    ''' </summary>
    Friend _sampleRate As Double = 0


    Friend Sub New(ByVal device As IDevice)
        Me._channelBuffer = New Int16((DEFAULT_DATA_BUFFER_SIZE) - 1) {}
        _headIndex = 0
        _tailIndex = 0
        _Device = device
        _Enabled = False
        _Number = 0

        'Analog units range is -10 to +10 by default
        _UnitsRange.Minimum = -10
        _UnitsRange.Maximum = 10

        'Input voltage range is -10 to +10 by default
        _InputLevel.Minimum = -10
        _InputLevel.Maximum = 10

        'Minimum and maximum values for 0-15 digital input
        _InputRange.Minimum = 0
        _InputRange.Maximum = 15

        'Only one input range for DI-155 IO channel
        _inputRangeList.Add(_InputRange)

        'DataRange Holds values for the minimum and maximum values of samples returned
        _DataRange.Minimum = 0
        _DataRange.Maximum = 15
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _sampleRate = 100

    End Sub

    Property OversamplingMethod As OversamplingMethod
        Get
            Return Me._AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    Property OversamplingFactor As Double
        Get
            Return Me._OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    'NOTE: although there is only one input range for this channel, we provide a list to allow 
    'iteration through input ranges of  different channels in a standard way
    Property InputRange As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))

        End Set
    End Property

    ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return Me._inputRangeList
        End Get
    End Property
    Property Enabled As Boolean Implements IDigital.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    ReadOnly Property Number As Integer Implements IDigital.Number
        Get
            Return _Number
        End Get
    End Property

    Property SampleRate As Double Implements IDigital.SampleRate
        Get
            ' Returns the achievable rate for the stored request, not the stored value itself.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal value As Double)
            ' Casts each slot to its expected type, so a channel of any other type in slots 0 to 6
            ' throws InvalidCastException. This channel's own field changes only through the slot
            ' 4 assignment.
            For i = 0 To 3 Step 1
                DirectCast(_Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
            Next
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = value
        End Set
    End Property

    ReadOnly Property DataRange As Range(Of Double) Implements IDigital.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Property Direction As IODirection Implements IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(ByVal value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property

    ReadOnly Property Available As Integer Implements IIn.Available
        Get
            ' Recomputed on every read under the device lock, so the cached _Available holds only
            ' the last result.
            SyncLock _Device
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Polls with no wait until size samples have been copied, so it returns only after enough data
    ''' arrives or an exception occurs. It returns size on success and -1 on any failure. After a
    ''' failure, samples already copied stay in buffer and _tailIndex stays advanced. T must accept
    ''' Int16 elements, or Array.Copy throws and -1 is returned.
    ''' </summary>
    Public Function GetData(Of T)(buffer() As T, offset As Integer, size As Integer) As Integer Implements IIn.GetData
        Dim _dstIndex As Integer

        Dim _samplesCopied As Integer
        Dim _samplesRemaining As Integer = size
        Dim _firstCopy As Integer
        Dim _samplesAvailable As Integer = 0

        _samplesCopied = 0
        _dstIndex = offset
        Try
            Do While _samplesRemaining > 0
                SyncLock _Device
                    ' A result of 0 or -1 fails the check below, so the loop simply polls again.
                    _samplesAvailable = CalculateAvailablePoints()
                End SyncLock

                'keep polling until samples are available
                If _samplesAvailable > 0 Then

                    SyncLock _Device
                        ' Copies no more than is still needed. For example, with 300 available and
                        ' 100 remaining, 100 are copied.
                        If _samplesAvailable > _samplesRemaining Then
                            _samplesCopied = _samplesRemaining
                        Else
                            _samplesCopied = _samplesAvailable
                        End If

                        ' The read crosses the end of the buffer and is split in two. With a
                        ' 1000-sample buffer, tail 900 and 250 to copy, 100 come from 900 to 999
                        ' and 150 from 0 to 149, and the tail becomes 150.
                        If _tailIndex + _samplesCopied > DEFAULT_DATA_BUFFER_SIZE Then
                            '-----------------------------------------------
                            '|     |||||||||copied||||||||||||  |   |     |
                            '|     |                      _head|   | _tail
                            '-----------------------------------------------
                            _firstCopy = (DEFAULT_DATA_BUFFER_SIZE) - _tailIndex
                            Array.Copy(_channelBuffer, _tailIndex, buffer, _dstIndex, _firstCopy)
                            _dstIndex += _firstCopy
                            Dim _secondCopy = _samplesCopied - _firstCopy
                            Array.Copy(_channelBuffer, 0, buffer, _dstIndex, _secondCopy)
                            _dstIndex += _secondCopy
                            _tailIndex = _samplesCopied - _firstCopy

                            'reset the wrap count
                            System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                        ElseIf _tailIndex + _samplesCopied = DEFAULT_DATA_BUFFER_SIZE Then

                            Array.Copy(_channelBuffer, _tailIndex, buffer, _dstIndex, _samplesCopied)
                            _dstIndex += _samplesCopied
                            ' A read that ends exactly at the buffer end puts the tail at 0 rather
                            ' than at the buffer size.
                            _tailIndex = 0

                            'reset the wrap count
                            System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        Else

                            '-----------------------------------------------
                            '|     |              |||||            |        |
                            '|     | _head        |||||| _tail    |        |
                            '-----------------------------------------------
                            Array.Copy(_channelBuffer, _tailIndex, buffer, _dstIndex, _samplesCopied)
                            _dstIndex += _samplesCopied
                            _tailIndex += _samplesCopied

                            ' The reader is more than one wrap behind. It takes the writer's wrap when
                            ' the head is past the tail, and the one before it otherwise, so
                            ' availability is again measured from the head to the tail.
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                If _headIndex > _tailIndex Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If

                        ' Cannot go below zero, because _samplesCopied was clamped to
                        ' _samplesRemaining.
                        _samplesRemaining -= _samplesCopied


                        'set back to zero to avoid multiple accounting
                        _samplesCopied = 0

                    End SyncLock
                End If
            Loop

            ' Reports the read position to the device in interleaved units, which means the device
            ' must be a DI155. For example, tail 150 with 3 channels enabled gives 450.
            DirectCast(_Device, DI155)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI155)._channelsEnabled

            ' The loop exits only when every requested sample has been copied, so size is the
            ' exact count.
            _samplesCopied = size

            'return number of samples copied
            Return _samplesCopied
        Catch ex As Exception

            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Counts unread samples. On the same lap it is head minus tail, floored at 0. Two or more laps
    ''' behind, it is the whole buffer. One lap behind with the head at or past the tail, it is also
    ''' the whole buffer. Otherwise it is size minus (tail minus head): with 1000 slots, tail 900
    ''' and head 100, that gives 200. A reader lap ahead of the writer returns -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer

        Try
            If (_previousWrapCount = _currentWrapCount) Then
                Dim avail As Integer = _headIndex - _tailIndex
                If avail < 0 Then avail = 0
                CalculateAvailablePoints = avail
            ElseIf (_previousWrapCount < _currentWrapCount - 1) Then
                CalculateAvailablePoints = DEFAULT_DATA_BUFFER_SIZE
            ElseIf _previousWrapCount < _currentWrapCount Then
                '-----------------------------------------------
                '|     |              |||||            |        |
                '|     |       _head  |||    _tail    |        |
                '-----------------------------------------------
                If _headIndex >= _tailIndex Then
                    CalculateAvailablePoints = DEFAULT_DATA_BUFFER_SIZE
                Else
                    Dim _availableSamples = (DEFAULT_DATA_BUFFER_SIZE) - (_tailIndex - _headIndex)
                    If _availableSamples < 0 Then
                        _availableSamples = 0
                    End If
                    CalculateAvailablePoints = _availableSamples
                End If
            Else
                CalculateAvailablePoints = -1
            End If

        Catch ex As Exception
            Return -1
        End Try

    End Function

    'Return the number of enabled channels/channelspecific

    Private Function GetScanListSize() As Integer

        Dim _scanlistsize = 0
        ' Slots 0 to 6 are counted; slot 7, the digital output, is never scanned.
        For i = 0 To 6
            If Me._Device.Channels(i).Enabled Then _scanlistsize += 1
        Next
        Return _scanlistsize

    End Function

    ''' <summary>
    ''' Decimation is 750000 divided by (enabled channels times the desired rate), and the result is
    ''' 750000 divided by (channels times decimation). For example, 2 channels at 100 gives 3750 and
    ''' returns exactly 100. 2 channels at 10000 gives 38, which is raised to 75 and returns 5000.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double


        If _desiredSampleRate <= 0 Then Throw New ArgumentException

        Dim _scanListSize = GetScanListSize()
        ' With no channels enabled it returns 0 instead of dividing by zero.
        If _scanListSize <= 0 Then Return 0

        Dim _decimation As Integer = CInt(750000.0 / (_scanListSize * _desiredSampleRate))

        ' Keeps decimation between 75 and 65535. One channel at 1 gives 750000, which is cut to
        ' 65535 and returns about 11.44.
        If _decimation < 75 Then _decimation = 75 Else If _decimation > (2 ^ 16) - 1 Then _decimation = (2 ^ 16) - 1

        Return 750000.0 / (_scanListSize * _decimation)

    End Function

    Private Sub New()

    End Sub


End Class

''' <summary>
''' Digital output channel. It is always slot number 11 and always reports Output as its direction.
''' </summary>
Public Class DI155DigitalOut
    Implements IDigital
    Implements IOut

    Private _Device As IDevice
    Friend _number As Integer
    Private _enabled As Boolean
    Private _acquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _dataRange As New Range(Of Double)
    Private _IOdirection As IODirection
    ''' <summary>
    ''' Starts at 0, which the rate getter rejects with ArgumentException until a rate has been set.
    ''' </summary>
    Friend _sampleRate As Double = 0
    Public Sub New(ByVal device As IDevice)
        _number = 11
        _Device = device
        _enabled = False
        _acquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _dataRange.Maximum = 1
        _dataRange.Minimum = 0
        _IOdirection = IODirection.Output
    End Sub

    Property OversamplingMethod As OversamplingMethod
        Get
            Return Me._acquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    Property OversamplingFactor As Double
        Get
            Return Me._OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Property Enabled As Boolean Implements IDigital.Enabled
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            _enabled = value
        End Set

    End Property

    ReadOnly Property Number As Integer Implements IDigital.Number
        Get
            Return _number
        End Get

    End Property


    Property SampleRate As Double Implements IDigital.SampleRate
        Get
            ' Uses the same decimation calculation as the input channel, over input slots 0 to 6.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal value As Double)
            For i = 0 To 3 Step 1
                DirectCast(_Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
            Next
            DirectCast(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
            DirectCast(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
            DirectCast(_Device.Channels(6), DI155CounterIn)._sampleRate = value
            ' Unlike the input channel, this setter also stores the rate on itself directly, since
            ' it is not one of slots 0 to 6.
            _sampleRate = value
        End Set

    End Property

    ReadOnly Property DataRange As Range(Of Double) Implements IDigital.DataRange
        Get
            Return _dataRange
        End Get
    End Property

    Property Direction As IODirection Implements IDigital.Direction
        Get
            Return _IOdirection
        End Get
        Set(ByVal value As IODirection)

        End Set
    End Property

    Public Function SetData(Of T)(buffer() As T, offset As Integer, size As Integer) As Integer Implements IOut.SetData
        Dim tmp As String
        Try
            ' Only buffer(offset) is sent; size is not used. The value is written as two hex
            ' digits, so 5 becomes "D05" plus a carriage return. A value that is not numeric
            ' makes CInt throw, and -1 is returned.
            tmp = (CInt(buffer(offset).ToString())).ToString("X2")
            ' X2 sets a minimum width of two digits, so 300 becomes "12C" and the command "D12C",
            ' and -1 becomes "FFFFFFFF".
            Dim temp As String = "D" + tmp + vbCr
            Dim bytesOut As Byte()
            bytesOut = System.Text.Encoding.ASCII.GetBytes(temp)
            ' ASCII encoding gives one byte per character, so Len(temp) equals the byte count. A
            ' connection that does not implement IConnectionIO throws, and -1 is returned.
            DirectCast(_Device.Connection, IConnectionIO).Write(bytesOut, 0, Len(temp))
            Return 0
        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Counts the enabled channels in slots 0 to 6, the same way the input channel does.
    ''' </summary>
    Private Function GetScanListSize() As Integer

        Dim _scanlistsize = 0
        For i = 0 To 6
            If Me._Device.Channels(i).Enabled Then _scanlistsize += 1
        Next
        Return _scanlistsize

    End Function

    ''' <summary>
    ''' Same limits as the input channel: decimation is kept between 75 and 65535 and divides a base
    ''' of 750000.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double


        If _desiredSampleRate <= 0 Then Throw New ArgumentException

        Dim _scanListSize = GetScanListSize()
        If _scanListSize <= 0 Then Return 0

        Dim _decimation As Integer = CInt(750000.0 / (_scanListSize * _desiredSampleRate))

        If _decimation < 75 Then _decimation = 75 Else If _decimation > (2 ^ 16) - 1 Then _decimation = (2 ^ 16) - 1

        Return 750000.0 / (_scanListSize * _decimation)

    End Function


End Class
End Namespace
