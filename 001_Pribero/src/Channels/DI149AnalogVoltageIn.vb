' Exposes one analog voltage input of a DI149 device as a reader of a circular buffer of Int16
' samples. After construction this class only reads _headIndex and _currentWrapCount. GetData and
' Available compare those with _tailIndex and _previousWrapCount, under a lock on the shared
' device object, to count the ready points, copy them out and advance the tail. Setting SampleRate
' stores one requested rate in all eleven device channels. Reading it turns that request into the
' nearest rate of the form 750000 divided by an integer divisor, limited by how many channels are
' enabled.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
    Public Class DI149AnalogVoltageIn : Implements IAnalogVoltage, IIn

#Region "Members"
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
        ''' Holds DEFAULT_DATA_BUFFER_SIZE points. The unread ones run from _tailIndex up to, but
        ''' not including, _headIndex, and continue at index 0 past the end.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' The wrap counters tell laps apart. Equal means head and tail are on the same lap. One
        ''' apart means the head has wrapped and the tail has not. Two or more apart makes
        ''' CalculateAvailablePoints report the whole buffer.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        ''' <summary>
        ''' Last count returned by Available; GetData computes its own count and does not update
        ''' this field.
        ''' </summary>
        Friend _Available As Integer = 0
        Friend _sampleRate As Double

#End Region

#Region "Constructors"
        Friend Sub New(ByVal device As IDevice)
            _channelQueue = New Queue

            ' VB array bounds are inclusive, so an upper bound of size - 1 gives exactly
            ' DEFAULT_DATA_BUFFER_SIZE elements, the length GetData wraps at.
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}

            ' local variables initializations
            _headIndex = 0
            _tailIndex = 0
            _Available = 0

            ' local variables initializations
            _Device = device
            _Enabled = False
            _Number = 0

            ' mode   variables initializations
            'acquisition
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            'unitsrange
            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10
            'input level 
            _InputLevel.Minimum = -10
            _InputLevel.Maximum = 10
            'input range
            _InputRange.Minimum = -10
            _InputRange.Maximum = 10
            'datarange
            _DataRange.Minimum = -2048
            _DataRange.Maximum = 2048
            ' datarate 
            _sampleRate = 100.0

        End Sub
#End Region

#Region "Properties"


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
                ' Returns the achievable rate, not the stored request. It is 0 when no device
                ' channel is enabled, and an ArgumentException is thrown if the stored request is
                ' not positive.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Writes the request into all eleven device channels, so they share one rate
                ' whichever channel it is set through. The casts expect channels 0 to 7 to be
                ' DI149AnalogVoltageIn and 8, 9 and 10 the digital, frequency and counter types;
                ' any other layout throws InvalidCastException partway through. No rounding or
                ' checking happens here.
                Dim i As Integer
                For i = 0 To 7
                    CType(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                Next i
                CType(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels(10), DI149CounterIn)._sampleRate = value

            End Set

        End Property

        Public ReadOnly Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
        End Property

        Public ReadOnly Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
        End Property

        ''' <summary>
        ''' Raw counts to volts through the slope and offset this channel computes at Start.
        ''' </summary>
        Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
            ' Reads _slope and _offset as they are at call time; this class never assigns them, so
            ' they hold 0 unless other code in the assembly sets them.
            Return Helpers.ConvertToVolts(Of T, Y)(rawData, _slope, _offset)
        End Function

        Public Property InputRange() As Pribero.Channels.Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Pribero.Channels.Range(Of Double))
                ' Stored as given; nothing checks it against PossibleInputRanges or DataRange.
                _InputRange = value
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Pribero.Channels.Range(Of Double)) Implements IAnalogVoltage.PossibleInputRanges
            Get
                ' The list is built anew on each call and holds only the current input range, so
                ' that is the single choice offered.
                Dim i As New List(Of Range(Of Double))
                i.Add(_InputRange)
                Return i
            End Get
        End Property
        Public ReadOnly Property DataRange() As Pribero.Channels.Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' Locks on the device object, the same lock GetData takes around its count and its
                ' copy, so the indices and wrap counters are read as one consistent set.
                SyncLock (_Device)
                    _Available = CalculateAvailablePoints()
                    'get the number of available points in the circular buffer
                    Return _Available
                End SyncLock
            End Get
        End Property
#End Region

#Region "Methods"

        ''' <summary>
        ''' Copies exactly size points into buffer from offset and advances the tail. It then sets
        ''' the device's interleaved tail to this channel's tail times the device's enabled-channel
        ''' count. When no points are ready it loops again at once without waiting, so it returns
        ''' only after size points have arrived or an exception occurs. A size of 0 or less skips
        ''' the loop.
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
                    ' A negative count comes from the previous wrap count being ahead of the
                    ' current one, or from a failure inside the calculation. It is retried just
                    ' like zero.
                    If availablePoints < 0 Then
                        Continue While
                    ElseIf availablePoints = 0 Then
                        'no points available; do nothing, this is not necessarily an error
                        Continue While
                    End If

                    ' The lock is taken again for the copy, so the head may have moved since the
                    ' count. Only the counted points are copied, and later arrivals wait for the
                    ' next pass. bytesTransferred holds a point count.
                    SyncLock (_Device)
                        'determine how many points are available in the circular buffer
                        If (availablePoints > sizeRemaining) Then
                            bytesTransferred = sizeRemaining
                        Else
                            bytesTransferred = availablePoints
                        End If

                        ' Copy wraps past the end. Example with buffer size N: the tail at N-3
                        ' with 5 points to copy gives distance 3 up to the end and 2 from index 0,
                        ' and the tail ends at 2.
                        If (_tailIndex + bytesTransferred) > DEFAULT_DATA_BUFFER_SIZE Then
                            distance = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, distance)
                            bufferOffset += distance
                            Dim doubleCopyLength As Integer = bytesTransferred - distance
                            Array.Copy(_channelBuffer, 0, buffer, bufferOffset, doubleCopyLength)
                            bufferOffset += doubleCopyLength

                            _tailIndex = bytesTransferred - distance
                            ' The tail has wrapped onto the head's lap, so equal counters make the
                            ' next count use head minus tail.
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
                                ' Reached when the tail was two or more laps behind and the full
                                ' buffer had been reported. The counters are resynced so later
                                ' counts use the index rules again: a head beyond the new tail
                                ' means the same lap, otherwise one lap behind.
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

                ' The loop exits only after all size points are copied, so size is returned. An
                ' exception returns -1, for example a buffer that is too short or an element type
                ' T that Array.Copy cannot widen Int16 into. Points copied before the failure stay
                ' in buffer, and the tail has already moved past them.
                distance = size
                Return distance
            Catch ex As Exception

                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Counts unread points from the indices and wrap counters; both callers hold the device
        ''' lock.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                ' Same lap: head minus tail, floored at 0.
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

                    ' One lap apart with the head at or past the tail means the head has lapped
                    ' the tail, so the whole buffer is reported as ready.
                    If (_headIndex >= _tailIndex) Then
                        'data has not been lost ?
                        Return DEFAULT_DATA_BUFFER_SIZE
                    End If

                    ' The head is behind the tail on the next lap. Example with buffer size N: the
                    ' tail at N-10 and the head at 5 give N - (N-15) = 15, which is the 10 points
                    ' up to the end plus 5 from index 0.
                    Dim availableSamples As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                    If (availableSamples < 0) Then
                        availableSamples = 0
                    End If
                    Return availableSamples
                End If

                ' Reached only when _previousWrapCount is greater than _currentWrapCount; GetData
                ' treats -1 as nothing to read and tries again.
                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Counts the enabled channels among device indices 0 to 10, the same eleven channels
        ''' SampleRate writes to.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim i As Integer
            Dim scanListSize As Integer = 0
            For i = 0 To 10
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
                    ' Assigning the Double quotient to an Integer rounds to nearest with ties to
                    ' even, so 100 Hz gives divisor 7500. A request below about 0.00035 Hz makes
                    ' the quotient exceed the Integer range and throws OverflowException here.
                    divisor = 750000.0 / _desiredSampleRate
                    ' Clamps the divisor to at least 75 per enabled channel and at most 0xFFFF
                    ' (65535). With 3 channels enabled, 10000 Hz gives 75, which is raised to 225,
                    ' for 3333.33 Hz. A 10 Hz request gives 75000, capped at 65535, for about
                    ' 11.44 Hz.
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
                ' Zero or negative requests throw here. So does NaN, since NaN > 0.0 is False.
                Throw New System.ArgumentException()
            End If
        End Function

#End Region

#Region "Constructors"
        Private Sub New()
            'do not allow a parameter less constructor
        End Sub
#End Region

    End Class
End Namespace
