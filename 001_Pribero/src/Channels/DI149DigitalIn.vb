' Buffers the DI149 digital input channel's samples in a circular Short array and hands them to a
' caller in order. This class moves only the read side, _tailIndex and _previousWrapCount; it only
' reads _headIndex and _currentWrapCount. Comparing the two lap counters lets
' CalculateAvailablePoints tell whether the writer is on the same lap, one lap ahead, or has
' overrun the reader. GetData polls that count under a lock on the device object and copies in one
' or two segments around the buffer end. It then publishes the read position to the device as an
' interleaved index. The sample-rate setter fans out to all eleven input channels, and the getter
' reports the rate after rounding to an integer clock interval.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels

    Public Class DI149DigitalIn
        Implements IDigital
        Implements IIn

        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _UnitsRange As New Range(Of Double)
        Private _InputLevel As New Range(Of Double)
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Friend _slope As Double
        Friend _offset As Double

        ''' <summary>
        ''' Circular sample store; its length DEFAULT_DATA_BUFFER_SIZE bounds every index and every
        ''' count computed below.
        ''' </summary>
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue

        ''' <summary>
        ''' _headIndex is the next write position and _tailIndex the next read position, so head
        ''' minus tail is the unread count on a shared lap.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' Lap counters: equal when the reader is on the writer's lap, one apart when the writer
        ''' has wrapped past the end and the reader has not.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        ''' <summary>
        ''' Holds the requested rate; SampleRate reports the rounded rate computed from it instead.
        ''' </summary>
        Friend _sampleRate As Double = 0.0

        ''' <summary>
        ''' Starts disabled with an empty buffer, every range 0 to 15, last-point oversampling with
        ''' factor 1 and a requested rate of 100; the number stays 0 unless assembly code sets the
        ''' Friend field.
        ''' </summary>
        Friend Sub New(device As IDevice)
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _UnitsRange.Minimum = 0.0
            _UnitsRange.Maximum = 15.0
            _InputLevel.Minimum = 0.0
            _InputLevel.Maximum = 15.0
            _InputRange.Minimum = 0.0
            _InputRange.Maximum = 15.0
            _DataRange.Minimum = 0.0
            _DataRange.Maximum = 15.0
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _sampleRate = 100.0
        End Sub

        Public ReadOnly Property OversamplingMethod As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
        End Property

        Public ReadOnly Property OversamplingFactor As Double
            Get
                Return _OverSamplingFactor
            End Get
        End Property

        Public Property InputRange As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(value As Range(Of Double))
                _InputRange = value
            End Set
        End Property

        ''' <summary>
        ''' Offers the current InputRange as the only choice, in a list built anew on each read.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Dim ranges As New List(Of Range(Of Double))()
                ranges.Add(_InputRange)
                Return ranges
            End Get
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate As Double Implements IChannel.SampleRate
            Get
                ' Computed on each read from the stored request, so it shifts when other channels
                ' are enabled or disabled.
                Return GetActualSampleRate(Me._sampleRate)
            End Get
            Set(value As Double)
                ' Writes the same requested rate into every input channel, relying on the fixed
                ' layout 0-7 analog voltage, 8 digital, 9 frequency, 10 counter; a device whose
                ' channels differ at those indices makes a cast throw.
                For i As Integer = 0 To 7
                    Dim channel As DI149AnalogVoltageIn = CType(_Device.Channels(i), DI149AnalogVoltageIn)
                    channel._sampleRate = value
                Next

                Dim digitalChan As DI149DigitalIn = CType(_Device.Channels(8), DI149DigitalIn)
                digitalChan._sampleRate = value

                Dim frequencyChan As DI149FrequencyIn = CType(_Device.Channels(9), DI149FrequencyIn)
                frequencyChan._sampleRate = value

                Dim counterChan As DI149CounterIn = CType(_Device.Channels(10), DI149CounterIn)
                counterChan._sampleRate = value
            End Set
        End Property

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        ''' <summary>
        ''' Always reports Input; the setter discards its value.
        ''' </summary>
        Public Property Direction As IODirection Implements IDigital.Direction
            Get
                Return IODirection.Input
            End Get
            Set(value As IODirection)
            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' Recomputes under the device lock that GetData also takes, then caches the result
                ' in _Available.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Blocks until exactly size points have been copied into buffer starting at offset,
        ''' busy-polling with no pause while nothing is ready, then returns size. Any exception,
        ''' such as a T that Array.Copy cannot convert Short into or a destination that is too
        ''' small, returns -1. Points copied before the failure stay in buffer and the tail stays
        ''' advanced.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim numPointsToCopy As Integer = 0
            Dim numPointsCopied As Integer = 0
            Dim availablePoints As Integer = 0
            Dim sizeRemaining As Integer = size
            Dim position As Integer = offset

            Try
                While sizeRemaining > 0

                    SyncLock _Device
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    If availablePoints < 0 Then
                        ' Buffer state invalid; poll again.
                    ElseIf availablePoints = 0 Then
                        ' No new data yet; poll again.
                    Else
                        SyncLock _Device
                            If availablePoints > sizeRemaining Then
                                numPointsToCopy = sizeRemaining
                            Else
                                numPointsToCopy = availablePoints
                            End If

                            ' The read crosses the end, so it copies from the tail to the end and
                            ' then the rest from index 0. With buffer size S, tail S-10 and 25
                            ' wanted: 10 come from the end, 15 from the start, and the tail
                            ' becomes 15.
                            If _tailIndex + numPointsToCopy > DEFAULT_DATA_BUFFER_SIZE Then
                                Dim segment1SizeToCopy As Integer = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, position, segment1SizeToCopy)
                                position = position + segment1SizeToCopy

                                Dim segment2SizeToCopy As Integer = numPointsToCopy - segment1SizeToCopy

                                Array.Copy(_channelBuffer, 0, buffer, position, segment2SizeToCopy)
                                position = position + segment2SizeToCopy

                                _tailIndex = numPointsToCopy - segment1SizeToCopy

                                ' Wrapping past the end puts the reader back on the writer's lap.
                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            ElseIf _tailIndex + numPointsToCopy = DEFAULT_DATA_BUFFER_SIZE Then
                                ' The read ends exactly at the buffer end, so the tail wraps to 0
                                ' and the lap counters are matched, as in the split case.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, position, numPointsToCopy)
                                position = position + numPointsToCopy

                                _tailIndex = 0

                                Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, position, numPointsToCopy)
                                position = position + numPointsToCopy
                                _tailIndex = _tailIndex + numPointsToCopy

                                ' If the reader had fallen two or more laps behind (an overrun,
                                ' reported as a full buffer), the lap counters are resynchronized.
                                ' With the head ahead of the tail, both are now on one lap;
                                ' otherwise the writer is one lap ahead.
                                If (_previousWrapCount + 1) < _currentWrapCount Then
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If

                            sizeRemaining = sizeRemaining - numPointsToCopy
                            numPointsToCopy = 0
                        End SyncLock
                    End If
                End While

                ' Publishes the read position in interleaved units, the per-channel tail times
                ' _channelsEnabled; for example, tail 40 with 3 gives 120.
                CType(_Device, DI149)._interleavedTailIndex = _tailIndex * CType(_Device, DI149)._channelsEnabled
                numPointsCopied = size

                Return numPointsCopied
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Same lap: head minus tail, floored at 0. Writer two or more laps ahead: the whole buffer
        ''' counts as available. Writer one lap ahead: the full buffer if the head has reached the
        ''' tail, otherwise the unread span across the wrap; with tail S-100 and head 50 that is
        ''' S-(S-150)=150. Reader ahead of the writer, or any exception: -1, which GetData treats as
        ''' a reason to poll again.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                If _previousWrapCount = _currentWrapCount Then
                    Dim numPoints As Integer = _headIndex - _tailIndex
                    If numPoints < 0 Then
                        numPoints = 0
                    End If

                    Return numPoints
                End If

                If _previousWrapCount < (_currentWrapCount - 1) Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                End If

                If _previousWrapCount < _currentWrapCount Then
                    If _headIndex >= _tailIndex Then
                        Return DEFAULT_DATA_BUFFER_SIZE
                    End If

                    Dim numPoints As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                    If numPoints < 0 Then
                        numPoints = 0
                    End If

                    Return numPoints
                End If

                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Counts enabled channels among device indices 0 through 10, the same eleven that the
        ''' sample-rate setter writes.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim size As Integer = 0

            For i As Integer = 0 To 10
                If _Device.Channels(i).Enabled Then
                    size = size + 1
                End If
            Next

            Return size
        End Function

        ''' <summary>
        ''' Rounds 750000 divided by the request to an integer interval, clamps it between 75 per
        ''' enabled channel and 65535, and returns 750000 over that interval. At 100 with 3
        ''' channels, 7500 stays and gives 100. At 10000, the interval of 75 is raised to 225,
        ''' giving 3333.33. At 5, 150000 is capped at 65535, giving about 11.44. With no channels
        ''' enabled it returns 0; a request of 0 or less throws ArgumentException.
        ''' </summary>
        Private Function GetActualSampleRate(_desiredSampleRate As Double) As Double
            If _desiredSampleRate > 0.0 Then
                Dim scanListSize As Integer = GetScanListSize()

                If scanListSize > 0 Then
                    Dim interval As Integer = CInt(Math.Round(750000.0 / _desiredSampleRate))

                    If interval < (75 * scanListSize) Then
                        interval = 75 * scanListSize
                    ElseIf interval > 65535 Then
                        interval = 65535
                    End If

                    Dim actualSampleRate As Double = 750000.0 / interval
                    Return actualSampleRate
                End If

                Return 0.0
            Else
                Throw New ArgumentException()
            End If
        End Function

        ''' <summary>
        ''' Being private, this constructor keeps code outside the class from creating a channel
        ''' without a device.
        ''' </summary>
        Private Sub New()

        End Sub
    End Class

End Namespace
