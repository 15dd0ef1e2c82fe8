' Models one analog voltage input of a DI155 device as a reader over a ring buffer of Short
' samples, together with the settings that decide how those samples are scaled and how fast they
' are taken. GetData and Available both measure readable points through CalculateAvailablePoints
' while holding a lock on the device object. They compare the reader's _tailIndex and
' _previousWrapCount against _headIndex and _currentWrapCount. Setting InputRange snaps the
' request to the nearest of eight fixed ranges and recomputes the slope that ConvertToVolts
' applies. The sample rate is shared: the setter writes it into all seven device channels, and the
' getter turns it into the achievable rate for the current number of enabled channels.
Imports System.Collections.Generic
Imports System.Threading
Imports Pribero.Devices

Namespace Channels

    Public Class DI155AnalogVoltageIn
        Implements IAnalogVoltage, IIn

        'Implementation of IIN for DI155AnalogVoltage channel

        Public Sub New(ByVal device As IDevice)
            ' The ring holds DEFAULT_DATA_BUFFER_SIZE points at indices 0 to size-1, and every
            ' wrap test in GetData and CalculateAvailablePoints compares against that same
            ' constant.
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            'Initialize head and tail indices to 0
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _InputRange.Minimum = -50
            _InputRange.Maximum = 50
            ' DataRange is fixed at -8192..8192, a span of 16384 counts, which is the same divisor
            ' the InputRange setter uses to compute _slope.
            _DataRange.Minimum = -8192
            _DataRange.Maximum = 8192
            _gainIndex = 0
            _sampleRate = 100.0

            ' The eight selectable ranges are listed widest first. _gainIndex is the zero-based
            ' position in this list, so reordering or inserting entries changes the index of every
            ' later range.
            Dim range1 As Range(Of Double) = New Range(Of Double)
            range1.Maximum = 50
            range1.Minimum = -50
            _inputRangeList.Add(range1)
            Dim range2 As Range(Of Double) = New Range(Of Double)
            range2.Maximum = 25
            range2.Minimum = -25
            _inputRangeList.Add(range2)
            Dim range3 As Range(Of Double) = New Range(Of Double)
            range3.Maximum = 12.5
            range3.Minimum = -12.5
            _inputRangeList.Add(range3)
            Dim range4 As Range(Of Double) = New Range(Of Double)
            range4.Maximum = 10
            range4.Minimum = -10
            _inputRangeList.Add(range4)
            Dim range5 As Range(Of Double) = New Range(Of Double)
            range5.Maximum = 6.25
            range5.Minimum = -6.25
            _inputRangeList.Add(range5)
            Dim range6 As Range(Of Double) = New Range(Of Double)
            range6.Maximum = 5
            range6.Minimum = -5
            _inputRangeList.Add(range6)
            Dim range7 As Range(Of Double) = New Range(Of Double)
            range7.Maximum = 3.125
            range7.Minimum = -3.125
            _inputRangeList.Add(range7)
            Dim range8 As Range(Of Double) = New Range(Of Double)
            range8.Maximum = 2.5
            range8.Minimum = -2.5
            _inputRangeList.Add(range8)

            ' The range is assigned through the property rather than the field, so GetInputRange
            ' and the slope calculation both run. range1 is picked with _gainIndex 0, and _slope
            ' becomes 100 / 16384 = 0.006103515625 volts per count.
            InputRange = range1
        End Sub

        Private Sub New()
        End Sub


        ' Default constructor made private to prevent
        ' clients from creating empty channel objects

#Region "DI155AnalogVoltageInChannel Class Variables"
        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As Range(Of Double) = New Range(Of Double)
        Private _DataRange As Range(Of Double) = New Range(Of Double)
        Private _DesiredInputRange As Range(Of Double) = New Range(Of Double)
        Friend _slope As Double
        Friend _offset As Double
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue
        ''' <summary>
        ''' GetData is the only code here that moves the read side, _tailIndex and
        ''' _previousWrapCount. _headIndex and _currentWrapCount are only read in this class; they
        ''' are Friend so other code in the assembly can reach them.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' The gap between _currentWrapCount and _previousWrapCount tells CalculateAvailablePoints
        ''' whether head and tail are in the same pass over the buffer, one pass apart, or further
        ''' apart.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0

        Friend _inputRangeList As List(Of Range(Of Double)) = New List(Of Range(Of Double))
        ''' <summary>
        ''' Zero-based index into _inputRangeList of the range GetInputRange last chose.
        ''' </summary>
        Friend _gainIndex As Integer
        Friend _sampleRate As Double = 0.0


#End Region

#Region "DI155AnalogVoltageInChannel properities"

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' The setter stores the requested rate, and this getter returns the achievable
                ' one, so reading back after a set can give a different number. A stored value of
                ' zero or less makes this getter throw ArgumentException.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' The rate is one setting for the whole device. Indices 0 to 3 must hold
                ' DI155AnalogVoltageIn, 4 DI155DigitalIn, 5 DI155FrequencyIn and 6 DI155CounterIn.
                ' Otherwise a CType throws InvalidCastException partway through, after the earlier
                ' channels have already been changed. The value is stored without any check.
                For counter As Integer = 0 To 3
                    CType(_Device.Channels(counter), DI155AnalogVoltageIn)._sampleRate = value
                Next
                CType(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
                CType(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
                CType(_Device.Channels(6), DI155CounterIn)._sampleRate = value
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get

            Set(ByVal AcquisitionMethod As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get

            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        ''' <summary>
        ''' Raw counts to volts through the slope and offset this channel computes at Start.
        ''' </summary>
        Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
            ' Uses _slope and _offset as they are at call time, so data read before an InputRange
            ' change is scaled with the new range's slope.
            Return Helpers.ConvertToVolts(Of T, Y)(rawData, _slope, _offset)
        End Function

        Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal Value As Range(Of Double))
                ' The requested range is never kept as given; it is replaced by the closest list
                ' entry, and _gainIndex changes as a side effect. Example: asking for -7..7
                ' selects -6.25..6.25 at index 4, and _slope becomes 12.5 / 16384 ≈ 0.000763 volts
                ' per count.
                _InputRange = GetInputRange(Value)
                _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0

            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Callers get the live list, not a copy, so changing it changes what GetInputRange
                ' can pick.
                Return _inputRangeList
            End Get
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get

                ' Takes the same device lock that GetData uses, so the four ring fields are read
                ' as a consistent set. The result is also cached in _Available.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()

                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Blocks until exactly size points have been copied into buffer starting at offset, taking
        ''' whatever is ready on each pass. Counts are array elements, not bytes. T must be a type
        ''' Array.Copy can widen Short into, such as Short, Integer or Double, and buffer must have
        ''' room for offset + size elements. Any exception makes the method return -1 instead of a
        ''' count.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Try
                Dim bytesRemaining As Integer = size
                Dim bytesToTransfer As Integer = 0
                Dim pointsAvailable As Integer = 0
                Dim currentOffset As Integer = offset

                ' When nothing is ready (0, or -1 for a wrap state CalculateAvailablePoints cannot
                ' measure), the loop re-checks at once with no pause until the write side
                ' advances.
                While bytesRemaining > 0
                    SyncLock _Device
                        pointsAvailable = CalculateAvailablePoints()
                    End SyncLock
                    If pointsAvailable < 0 Then

                    ElseIf pointsAvailable = 0 Then

                    Else
                        SyncLock _Device
                            ' Never copies more than was asked for or more than is ready. Example:
                            ' with 300 still wanted and 120 ready, it copies 120 and loops for the
                            ' other 180.
                            If pointsAvailable > bytesRemaining Then
                                bytesToTransfer = bytesRemaining
                            Else
                                bytesToTransfer = pointsAvailable

                            End If

                            ' The readable span runs past the end of the array, so the copy is
                            ' split: first up to the end, then the rest from index 0. Example:
                            ' with N the buffer size, tail at N-50 and 80 to copy, 50 come from
                            ' the end, 30 from the start, and the tail ends at 30. Crossing the
                            ' end puts the reader in the writer's pass, so the two wrap counts are
                            ' made equal.
                            If _tailIndex + bytesToTransfer > DEFAULT_DATA_BUFFER_SIZE Then
                                Dim firstPart As Integer = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, firstPart)
                                currentOffset += firstPart
                                Dim secondPart As Integer = bytesToTransfer - firstPart
                                Array.Copy(_channelBuffer, 0, buffer, currentOffset, secondPart)
                                currentOffset += secondPart
                                _tailIndex = bytesToTransfer - firstPart
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            ElseIf _tailIndex + bytesToTransfer = DEFAULT_DATA_BUFFER_SIZE Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, bytesToTransfer)
                                currentOffset += bytesToTransfer
                                _tailIndex = 0
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, bytesToTransfer)
                                currentOffset += bytesToTransfer
                                _tailIndex += bytesToTransfer
                                ' If the writer is two or more passes ahead, the reader is
                                ' resynchronised. It goes to the same pass when the head is still
                                ' beyond the new tail, and to one pass behind otherwise. After
                                ' that, CalculateAvailablePoints measures the gap instead of
                                ' reporting a full buffer.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1

                                    End If
                                End If

                            End If
                            bytesRemaining -= bytesToTransfer
                            bytesToTransfer = 0

                        End SyncLock

                    End If

                End While
                ' Publishes the read position in interleaved terms: this channel's tail times the
                ' DI155 device's enabled-channel count. The cast requires _Device to be a DI155.
                CType(_Device, DI155)._interleavedTailIndex = _tailIndex * CType(_Device, DI155)._channelsEnabled

                ' The loop only exits once every requested point has been copied, so the full size
                ' is reported.
                Dim bytesTransfered As Integer = size
                Return bytesTransfered
            Catch ex As Exception
                Return -1

            End Try
        End Function

#End Region


#Region "Additional Methods"

        ''' <summary>
        ''' Uses the wrap counts to tell which pass each index is in. In the same pass, the result
        ''' is head - tail, never below 0. When the writer is more than one pass ahead, it is the
        ''' whole buffer. When the writer is one pass ahead, it is the whole buffer if the head has
        ''' reached the tail, otherwise N - (tail - head). Example: tail at N-100 and head at 100
        ''' gives 200. A reader ahead of the writer matches no case and gets -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                If _previousWrapCount = _currentWrapCount Then
                    'calcuate points in same wrap
                    Dim bytesavailable As Integer = _headIndex - _tailIndex

                    If bytesavailable < 0 Then

                        bytesavailable = 0

                    End If

                    Return bytesavailable

                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    'max number of points ready for retrieval
                    Return DEFAULT_DATA_BUFFER_SIZE
                ElseIf _previousWrapCount < _currentWrapCount Then
                    'calculate points at head and tail
                    If _headIndex >= _tailIndex Then

                        Return DEFAULT_DATA_BUFFER_SIZE
                    Else

                        Dim bytesavailable As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                        If bytesavailable < 0 Then
                            bytesavailable = 0
                        End If

                        Return bytesavailable
                    End If
                End If
                'Invalid case return -1

            Catch ex As Exception
                Return -1
            End Try
            Return -1
        End Function


        ''' <summary>
        ''' Picks the entry whose Maximum is nearest the requested Maximum; the nearer Minimum only
        ''' breaks an exact tie. Both tests are strict, so on a full tie the earlier entry stays.
        ''' Entry 0 is compared with itself first and kept. An empty list throws on the first index.
        ''' Example: a request of -30..30 gives Maximum deltas 20, 5, 17.5 and so on, so -25..25
        ''' wins with _gainIndex 1.
        ''' </summary>
        Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim counter As Integer = 0

            'Set index of the analog input range to 0
            _gainIndex = 0
            'Set voltage range to the first entry of the list
            Dim _AnalogVoltageInputRange As Range(Of Double) = _inputRangeList(0)

            'Calculate the Maximum Delta from the Desired input Range
            Dim delta As Double = Math.Abs(_AnalogVoltageInputRange.Maximum - _DesiredInputRange.Maximum)
            'Calculate the Minimum Delta from the Desired input Range
            Dim deltaMin As Double = Math.Abs(_AnalogVoltageInputRange.Minimum - _DesiredInputRange.Minimum)
            'Walk through all the items in _inputRage list and 
            'assign the closes input range to _AnalogVoltageInputRange
            For Each candidateRange As Range(Of Double) In _inputRangeList

                If delta > Math.Abs(candidateRange.Maximum - _DesiredInputRange.Maximum) Then

                    _AnalogVoltageInputRange = candidateRange
                    _gainIndex = counter
                    delta = Math.Abs(_AnalogVoltageInputRange.Maximum - _DesiredInputRange.Maximum)
                    deltaMin = Math.Abs(_AnalogVoltageInputRange.Minimum - _DesiredInputRange.Minimum)

                ElseIf delta = Math.Abs(candidateRange.Maximum - _DesiredInputRange.Maximum) Then
                    'Do a check if the delta minimum is closer and return the next closer range
                    If deltaMin > Math.Abs(candidateRange.Minimum - _DesiredInputRange.Minimum) Then
                        _AnalogVoltageInputRange = candidateRange
                        _gainIndex = counter
                        delta = Math.Abs(_AnalogVoltageInputRange.Maximum - _DesiredInputRange.Maximum)
                        deltaMin = Math.Abs(_AnalogVoltageInputRange.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If
                counter += 1
            Next

            'Return _AnalogVoltage InputRange by keeping old InputRange assignment due to minimum impact
            Return _AnalogVoltageInputRange
        End Function

        ''' <summary>
        ''' Counts the enabled channels among device indices 0 to 6, the same seven the SampleRate
        ''' setter updates.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim count As Integer = 0
            ' traverse through channels
            For channelNumber As Integer = 0 To 6
                ' check if a particular channel is enabled
                If _Device.Channels(channelNumber).Enabled Then
                    count += 1 ' increment count of channels enabled
                End If
            Next
            Return count  ' return number of channels enabled

        End Function


        ''' <summary>
        ''' Rounds 750000 / (channels * desired) to an integer divisor n using Math.Round's
        ''' round-half-to-even, clamps n to 75..65535, and returns 750000 / (channels * n). Example:
        ''' 4 channels at 100 gives n = 1875 and exactly 100. 7 channels at 2000 gives n = 54,
        ''' raised to 75, so the result is 750000 / 525 ≈ 1428.57. A request so small that the
        ''' quotient exceeds the Integer range makes CInt throw OverflowException. With no channel
        ''' enabled the result is 0.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            If _desiredSampleRate <= 0 Then
                Throw New ArgumentException

            End If
            Dim numberOfChannels As Integer = GetScanListSize()
            If numberOfChannels > 0 Then
                Dim n As Integer = CInt(Math.Round(750000 / (numberOfChannels * _desiredSampleRate)))
                If n < 75 Then
                    n = 75
                ElseIf n > &HFFFF Then
                    n = &HFFFF
                End If
                Return 750000 / (numberOfChannels * n)
            Else
                Return 0
            End If

        End Function

#End Region

    End Class
End Namespace
