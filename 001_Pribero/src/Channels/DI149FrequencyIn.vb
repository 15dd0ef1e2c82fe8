' Reads the frequency channel of a DI149 device from a circular Int16 buffer, with the same
' tail-side logic as the analog and counter channels. Available and GetData work under a lock on
' the shared device object: they compare head and tail indices and wrap counters to count ready
' points, copy them out and advance the tail. The class also keeps a fixed list of eleven input
' ranges, from 0 to 10000 down to 0 to 5. Setting InputRange snaps the request to the entry with
' the closest maximum and records its one-based position in _gainIndex. SampleRate shares one
' requested rate across all eleven device channels and reads back the achievable rate.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
    Public Class DI149FrequencyIn : Implements IFrequency, IIn

#Region "Members"
        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double

        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)


        Friend _slope As Double
        Friend _offset As Double
        ''' <summary>
        ''' DEFAULT_DATA_BUFFER_SIZE readings. The unread ones lie from _tailIndex to just before
        ''' _headIndex, wrapping at the end.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' Lap counters for head and tail; they decide which rule CalculateAvailablePoints applies.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        ''' <summary>
        ''' Backs the Rate property; the constructor sets it to 10000, and it is stored without
        ''' checks.
        ''' </summary>
        Friend _rate As Double
        Friend _gain As Double = 1.0

        'New stuff

        Friend _inputRangeList As New List(Of Range(Of Double))

        ''' <summary>
        ''' One-based position in _inputRangeList of the range last chosen by GetInputRange. A value
        ''' of 1 matches the default 0 to 10000 range.
        ''' </summary>
        Friend _gainIndex As Integer


        ''' <summary>
        ''' Requested rate, shared with the other channels through the SampleRate setter.
        ''' </summary>
        Friend _sampleRate As Double = 0.0
#End Region

#Region "Constructors"
        Friend Sub New(ByVal device As IDevice)
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0
            ' local variables initializations
            'unitsrange 
            _InputRange.Minimum = 0
            ' The default matches the first list entry, consistent with _gainIndex starting at 1.
            _InputRange.Maximum = 10000
            'datarange
            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384
            _Available = 0
            'acquisition
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0

            _rate = 10000

            _sampleRate = 100.0
            _gainIndex = 1

            ' Eleven ranges are built and appended. Their list positions 0 to 10 correspond to
            ' _gainIndex values 1 to 11.
            Dim i10000, i5000, i2000, i1000, i500, i200, i100, i50, i20, i10, i5 As Range(Of Double)

            ' Entries run from the widest maximum down, and every minimum is 0. GetInputRange keeps
            ' the earlier entry on a tie, so this order decides which range wins.
            i10000 = New Range(Of Double)
            i10000.Maximum = 10000
            i10000.Minimum = 0
            _inputRangeList.Add(i10000)


            i5000 = New Range(Of Double)
            i5000.Maximum = 5000
            i5000.Minimum = 0
            _inputRangeList.Add(i5000)


            i2000 = New Range(Of Double)
            i2000.Maximum = 2000
            i2000.Minimum = 0
            _inputRangeList.Add(i2000)


            i1000 = New Range(Of Double)
            i1000.Maximum = 1000
            i1000.Minimum = 0
            _inputRangeList.Add(i1000)


            i500 = New Range(Of Double)
            i500.Maximum = 500
            i500.Minimum = 0
            _inputRangeList.Add(i500)


            i200 = New Range(Of Double)
            i200.Maximum = 200
            i200.Minimum = 0
            _inputRangeList.Add(i200)


            i100 = New Range(Of Double)
            i100.Maximum = 100
            i100.Minimum = 0
            _inputRangeList.Add(i100)


            i50 = New Range(Of Double)
            i50.Maximum = 50
            i50.Minimum = 0
            _inputRangeList.Add(i50)


            i20 = New Range(Of Double)
            i20.Maximum = 20
            i20.Minimum = 0
            _inputRangeList.Add(i20)


            i10 = New Range(Of Double)
            i10.Maximum = 10
            i10.Minimum = 0
            _inputRangeList.Add(i10)


            i5 = New Range(Of Double)
            i5.Maximum = 5
            i5.Minimum = 0
            ' Any desired maximum below 7.5 snaps to this last entry, as do negative ones, giving
            ' _gainIndex 11. Exactly 7.5 ties with 0 to 10, which wins as the earlier entry.
            _inputRangeList.Add(i5)


        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
        End Property
        Public ReadOnly Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Int32 Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Returns 0 when no device channel is enabled, and throws ArgumentException when
                ' the stored request is not positive.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Writes the request into every device channel through casts by index. A channel
                ' of an unexpected type throws InvalidCastException after the earlier ones were
                ' updated.
                Dim i As Integer
                For i = 0 To 7
                    CType(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                Next i
                CType(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels(10), DI149CounterIn)._sampleRate = value
            End Set
        End Property

        Public Property InputRange() As Pribero.Channels.Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value_desired As Pribero.Channels.Range(Of Double))
                ' Snaps the request to a list entry instead of storing it, and updates _gainIndex
                ' as a side effect. For example, a request for 0 to 300 stores 0 to 200.
                _InputRange = GetInputRange(value_desired)
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Pribero.Channels.Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Returns the list instance itself, so changes a caller makes to it change what
                ' GetInputRange can choose from.
                Return _inputRangeList
            End Get
        End Property

        Public ReadOnly Property DataRange() As Pribero.Channels.Range(Of Double) Implements IFrequency.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Rate() As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                ' Stored as given, with no range check.
                _rate = value
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                SyncLock (_Device)
                    ' Uses the same device lock as GetData, so the indices and counters are read
                    ' together.
                    _Available = CalculateAvailablePoints()
                    'get the number of available points in circular buffer for frequency 
                    Return _Available
                End SyncLock
            End Get
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Copies exactly size readings into buffer from offset. It spins without delay while none
        ''' are ready, so it returns only after size points have been copied or an exception occurs.
        ''' At the end it sets the device's interleaved tail to this tail times the enabled-channel
        ''' count.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim sizeRemaining As Integer = size
            Dim bytesTransferred As Integer = 0
            Dim availablePoints As Integer = 0
            Dim bufferOffset As Integer = offset
            Dim distance As Integer
            Try
                While (sizeRemaining > 0)
                    'get the number of points currently available
                    SyncLock (_Device)
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock
                    ' A negative count, meaning the previous lap count is ahead or the calculation
                    ' failed, is retried like zero.
                    If availablePoints < 0 Then
                        Continue While
                    ElseIf availablePoints = 0 Then
                        'no points available
                        Continue While
                    End If

                    ' Copies the smaller of the earlier count and what is still requested. Points
                    ' that arrived after the count wait for the next pass.
                    SyncLock (_Device)
                        'determine how many points are available in the circular buffer
                        If (availablePoints > sizeRemaining) Then
                            bytesTransferred = sizeRemaining
                        Else
                            bytesTransferred = availablePoints
                        End If

                        ' Wrapping copy. With buffer size N, the tail at N-1 and 4 points to copy
                        ' take 1 from the end and 3 from index 0, and the tail ends at 3.
                        If (_tailIndex + bytesTransferred) > DEFAULT_DATA_BUFFER_SIZE Then
                            distance = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, distance)
                            bufferOffset += distance
                            Dim doubleCopyLength As Integer = bytesTransferred - distance
                            Array.Copy(_channelBuffer, 0, buffer, bufferOffset, doubleCopyLength)
                            bufferOffset += doubleCopyLength

                            _tailIndex = bytesTransferred - distance
                            ' The tail has wrapped onto the head's lap, so the counters are made
                            ' equal.
                            Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                        ElseIf (_tailIndex + bytesTransferred) = DEFAULT_DATA_BUFFER_SIZE Then
                            ' we will reach the end but not beyond it 
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, bytesTransferred)
                            bufferOffset += bytesTransferred
                            _tailIndex = 0 ' move tail to start of buffer
                            Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        Else ' we will not reach the end of the buffer so just move tail forward
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, bytesTransferred)
                            bufferOffset += bytesTransferred
                            _tailIndex += bytesTransferred
                            ' adjust the _ previous wrap count
                            If ((_previousWrapCount + 1) < _currentWrapCount) Then
                                ' Runs only after a gap of two or more laps, where the whole
                                ' buffer had been reported. The previous count is moved to the
                                ' head's lap if the head is still ahead, otherwise to one lap
                                ' behind.
                                If (_headIndex > _tailIndex) Then
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If
                        sizeRemaining -= bytesTransferred
                        bytesTransferred = 0
                    End SyncLock
                End While

                'update interleaved point 
                CType(_Device, DI149)._interleavedTailIndex = _tailIndex * CType(_Device, DI149)._channelsEnabled

                ' The loop exits only once size points are copied, so size is returned. On an
                ' exception, -1 is returned with the partial copy left in buffer and the tail
                ' already advanced.
                distance = size
                Return distance
            Catch ex As Exception

                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Ready-point count under the caller's device lock, or -1 if the previous lap count is
        ''' ahead of the current one or the calculation throws.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                If (_previousWrapCount = _currentWrapCount) Then
                    Dim availableSamples As Integer = _headIndex - _tailIndex
                    If availableSamples < 0 Then
                        availableSamples = 0
                    End If
                    Return availableSamples
                ElseIf (_previousWrapCount < _currentWrapCount - 1) Then
                    'they are at least two wraps apart which means data has been lost;
                    Return DEFAULT_DATA_BUFFER_SIZE
                ElseIf (_previousWrapCount < _currentWrapCount) Then

                    ' One lap apart with the head at or past the tail means the head has overtaken
                    ' the tail, so the full buffer is reported.
                    If (_headIndex >= _tailIndex) Then
                        'data has not been lost ?
                        Return DEFAULT_DATA_BUFFER_SIZE
                    End If

                    ' With buffer size N, the tail at N-20 and the head at 30 give N - (N-50) = 50
                    ' points: 20 before the end and 30 from index 0.
                    Dim availableSamples As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                    If (availableSamples < 0) Then
                        availableSamples = 0
                    End If
                    Return availableSamples
                End If

                ' Only when _previousWrapCount exceeds _currentWrapCount.
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Private Function GetScanListSize() As Integer
            Dim i As Integer
            Dim scanListSize As Integer = 0
            For i = 0 To 10
                ' Counts every enabled channel among the device's eleven, this one included.
                If _Device.Channels(i).Enabled = True Then
                    scanListSize += 1
                End If
            Next i
            Return scanListSize
        End Function
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            Dim scanListSize As Integer
            Dim divisor As Integer
            If _desiredSampleRate > 0.0 Then
                scanListSize = GetScanListSize()
                If scanListSize > 0 Then
                    ' The Integer assignment rounds to nearest; 200 Hz gives 3750 and reads back
                    ' as exactly 200 Hz.
                    divisor = 750000.0 / _desiredSampleRate
                    ' The divisor is bounded below by 75 per enabled channel and above by 65535.
                    ' With 2 channels enabled, 5000 Hz gives 150, which is allowed, for exactly
                    ' 5000 Hz. A 1 Hz request caps at 65535, for about 11.44 Hz.
                    If (divisor < (75 * scanListSize)) Then
                        divisor = 75 * scanListSize
                    ElseIf divisor > &HFFFF Then
                        divisor = &HFFFF
                    End If
                    Dim bestSampleRate As Double = 750000.0 / divisor
                    Return bestSampleRate
                Else
                    Return 0.0
                End If

            Else
                ' Non-positive and NaN requests end here.
                Throw New System.ArgumentException()
            End If
        End Function

#End Region


#Region "NewStuff"
        ''' <summary>
        ''' Picks the entry of _inputRangeList whose Maximum is nearest the desired one; the
        ''' distance between minimums decides only exact ties. Sets _gainIndex to the chosen entry's
        ''' one-based position. Because every minimum in the list is 0, the desired minimum never
        ''' changes the choice.
        ''' </summary>
        Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim deltaUpper As Double
            Dim deltaLower As Double
            Dim selectedIndex As Integer = 0
            ' Starts from the first entry, so when nothing is strictly closer the result is 0 to
            ' 10000 with _gainIndex 1. This happens for any desired maximum of 7500 or more.
            _gainIndex = 1
            Dim selectedRange As Range(Of Double) = _inputRangeList(0)
            deltaUpper = Math.Abs(selectedRange.Maximum - _DesiredInputRange.Maximum)
            deltaLower = Math.Abs(selectedRange.Minimum - _DesiredInputRange.Minimum)
            Dim compareRange As Range(Of Double)
            ' The first pass compares the starting entry with itself, which leaves it selected.
            ' selectedIndex counts positions in step, so _gainIndex can be set to that index plus
            ' one.
            For Each compareRange In _inputRangeList
                ' Example for desired 0 to 300: the distances are 9700, 4700, 1700, 700, 200, 100,
                ' then they grow again. So 0 to 200 wins at position 5, and _gainIndex becomes 6.
                If (deltaUpper > Math.Abs(compareRange.Maximum - _DesiredInputRange.Maximum)) Then
                    selectedRange = compareRange
                    _gainIndex = selectedIndex + 1
                    deltaUpper = Math.Abs(selectedRange.Maximum - _DesiredInputRange.Maximum)
                    deltaLower = Math.Abs(selectedRange.Minimum - _DesiredInputRange.Minimum)
                ElseIf (deltaUpper = Math.Abs(compareRange.Maximum - _DesiredInputRange.Maximum)) Then
                    ' An equal maximum distance keeps the current pick unless the new minimum is
                    ' strictly closer. For desired 0 to 350, 0 to 500 and 0 to 200 are both 150
                    ' away, so 0 to 500 stays, with _gainIndex 5.
                    If (deltaLower > Math.Abs(compareRange.Minimum - _DesiredInputRange.Minimum)) Then
                        selectedRange = compareRange
                        _gainIndex = selectedIndex + 1
                        deltaUpper = Math.Abs(selectedRange.Maximum - _DesiredInputRange.Maximum)
                        deltaLower = Math.Abs(selectedRange.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If
                selectedIndex += 1
            Next
            ' The returned entry comes from the list itself; InputRange stores it as the current
            ' range.
            Return selectedRange
        End Function
#End Region
    End Class
End Namespace
