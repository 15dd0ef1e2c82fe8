' Represents the frequency input of a DI155 device: a ring-buffer reader for Short samples, a
' choice among eleven frequency ranges from 0..10000 down to 0..5, and the device-wide sample
' rate. GetData and Available measure readable points with CalculateAvailablePoints under a lock
' on the device object. They compare the reader's _tailIndex and _previousWrapCount with
' _headIndex and _currentWrapCount. Setting InputRange snaps the request to the nearest listed
' range, records a one-based _gainIndex and recomputes _slope. Setting SampleRate writes into all
' seven device channels, and reading it returns the achievable rate for the current
' enabled-channel count.
Imports System.Collections.Generic
Imports System.Threading
Imports Pribero.Devices

Namespace Channels

    Public Class DI155FrequencyIn
        Implements IFrequency, IIn

        'Implementation of IIN for DI155Frequency channel

        Friend Sub New(ByVal device As IDevice)
            ' The ring holds DEFAULT_DATA_BUFFER_SIZE points, and all wrap tests compare against
            ' the same constant.
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}

            'Initialize head and tail indices to 0
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            ' The initial range is written to the field directly, so GetInputRange does not run.
            ' _slope keeps its default of 0 until InputRange is assigned.
            _InputRange.Minimum = 0
            _InputRange.Maximum = 10000
            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            ' Rate starts at 10000 and is kept apart from InputRange; setting one does not change
            ' the other.
            _rate = 10000
            _sampleRate = 100
            ' 1 matches the first list entry under GetInputRange's one-based numbering, and that
            ' entry has the same bounds as the initial 0..10000 range.
            _gainIndex = 1
            'Populate InputRange
            Dim range2 As Range(Of Double) = New Range(Of Double)
            range2.Maximum = 10000
            range2.Minimum = 0
            _inputRangeList.Add(range2)
            Dim range3 As Range(Of Double) = New Range(Of Double)
            range3.Maximum = 5000
            range3.Minimum = 0
            _inputRangeList.Add(range3)
            Dim range4 As Range(Of Double) = New Range(Of Double)
            range4.Maximum = 2000
            range4.Minimum = 0
            _inputRangeList.Add(range4)
            Dim range5 As Range(Of Double) = New Range(Of Double)
            range5.Maximum = 1000
            range5.Minimum = 0
            _inputRangeList.Add(range5)
            Dim range6 As Range(Of Double) = New Range(Of Double)
            range6.Maximum = 500
            range6.Minimum = 0
            _inputRangeList.Add(range6)
            Dim range7 As Range(Of Double) = New Range(Of Double)
            range7.Maximum = 200
            range7.Minimum = 0
            _inputRangeList.Add(range7)
            Dim range8 As Range(Of Double) = New Range(Of Double)
            range8.Maximum = 100
            range8.Minimum = 0
            _inputRangeList.Add(range8)
            Dim range9 As Range(Of Double) = New Range(Of Double)
            range9.Maximum = 50
            range9.Minimum = 0
            _inputRangeList.Add(range9)

            Dim range10 As Range(Of Double) = New Range(Of Double)
            range10.Maximum = 20
            range10.Minimum = 0
            _inputRangeList.Add(range10)


            Dim range11 As Range(Of Double) = New Range(Of Double)
            range11.Maximum = 10
            range11.Minimum = 0
            _inputRangeList.Add(range11)

            Dim range12 As Range(Of Double) = New Range(Of Double)
            range12.Maximum = 5
            range12.Minimum = 0
            _inputRangeList.Add(range12)

        End Sub

#Region "DI155FrequencyInChannel Class Variables"
        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As Range(Of Double) = New Range(Of Double)
        Private _DataRange As Range(Of Double) = New Range(Of Double)
        Friend _slope As Double
        Friend _offset As Double
        Friend _channelBuffer As Short()
        Friend _channelQueue As Queue
        ''' <summary>
        ''' Only GetData moves _tailIndex and _previousWrapCount. _headIndex and _currentWrapCount
        ''' are only read in this class.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _rate As Double

        Friend _inputRangeList As List(Of Range(Of Double)) = New List(Of Range(Of Double))
        ''' <summary>
        ''' One-based position of the chosen range in _inputRangeList.
        ''' </summary>
        Friend _gainIndex As Integer
        Friend _sampleRate As Double = 0.0
#End Region

#Region "DI155FrequencyInChannel properities"
        ''' <summary>
        ''' Chooses the entry whose Maximum is nearest the requested Maximum; the nearer Minimum
        ''' only breaks an exact tie. Strict comparisons keep the earlier entry on a full tie, and
        ''' entry 0, compared with itself first, stays. Example: a request of 0..300 gives deltas
        ''' 9700, 4700, 1700, 700, 200, 100, 200 and so on. So 0..200 wins at position 5, and
        ''' _gainIndex becomes 6. An empty list throws on the first index.
        ''' </summary>
        Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim counter As Integer = 0
            ' initialize index of array to 0

            _gainIndex = 1
            Dim _FrequencyInputRange As Range(Of Double) = _inputRangeList(0)
            Dim delta As Double = Math.Abs(_FrequencyInputRange.Maximum - _DesiredInputRange.Maximum)
            Dim deltaMin As Double = Math.Abs(_FrequencyInputRange.Minimum - _DesiredInputRange.Minimum)
            For Each candidateRange As Range(Of Double) In _inputRangeList
                If delta > Math.Abs(candidateRange.Maximum - _DesiredInputRange.Maximum) Then
                    _FrequencyInputRange = candidateRange
                    _gainIndex = counter + 1
                    delta = Math.Abs(_FrequencyInputRange.Maximum - _DesiredInputRange.Maximum)
                    deltaMin = Math.Abs(_FrequencyInputRange.Minimum - _DesiredInputRange.Minimum)

                ElseIf delta = Math.Abs(candidateRange.Maximum - _DesiredInputRange.Maximum) Then
                    If deltaMin > Math.Abs(candidateRange.Minimum - _DesiredInputRange.Minimum) Then
                        _FrequencyInputRange = candidateRange
                        _gainIndex = counter + 1
                        delta = Math.Abs(_FrequencyInputRange.Maximum - _DesiredInputRange.Maximum)
                        deltaMin = Math.Abs(_FrequencyInputRange.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If
                counter += 1
            Next

            Return _FrequencyInputRange
        End Function


        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get

            Set(ByVal AcquisitionMethod As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property


        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get

            Set(ByVal value As Double)
                Throw New NotImplementedException

            End Set
        End Property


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
                ' Returns the achievable rate for the stored request, not the request itself. A
                ' stored value of zero or less throws ArgumentException.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' There is one rate for the whole device. Indices 0 to 3 must be
                ' DI155AnalogVoltageIn, 4 DI155DigitalIn, 5 DI155FrequencyIn and 6 DI155CounterIn.
                ' Otherwise CType throws after earlier channels have already been updated. The
                ' value is not checked.
                For counter As Integer = 0 To 3
                    CType(_Device.Channels(counter), DI155AnalogVoltageIn)._sampleRate = value
                Next
                CType(_Device.Channels(4), DI155DigitalIn)._sampleRate = value
                CType(_Device.Channels(5), DI155FrequencyIn)._sampleRate = value
                CType(_Device.Channels(6), DI155CounterIn)._sampleRate = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property InputRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal Value As Range(Of Double))
                ' The request itself is not kept; the nearest list entry replaces it. Example:
                ' assigning 0..1200 selects 0..1000 and gives _slope = 1000 / 16384 ≈ 0.061 per
                ' count.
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


        Public Property Rate() As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal Value As Double)
                _rate = Value
            End Set
        End Property


        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get

                ' Takes the same device lock as GetData so the ring fields are read together, and
                ' caches the count in _Available.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()

                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Blocks until exactly size points have been copied into buffer from offset, re-checking
        ''' at once whenever nothing is ready. Counts are array elements. T must accept Short values
        ''' widened by Array.Copy, and buffer must have room for offset + size elements. Returns
        ''' size when done and -1 on any exception.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Try
                Dim bytesRemaining As Integer = size
                Dim bytesToTransfer As Integer = 0
                Dim pointsAvailable As Integer = 0
                Dim currentOffset As Integer = offset

                While bytesRemaining > 0
                    SyncLock _Device
                        pointsAvailable = CalculateAvailablePoints()
                    End SyncLock
                    If pointsAvailable < 0 Then

                    ElseIf pointsAvailable = 0 Then

                    Else
                        SyncLock _Device
                            ' The copy is capped by both the remaining request and what is ready.
                            ' Example: 300 wanted with 120 ready copies 120 and loops for 180.
                            If pointsAvailable > bytesRemaining Then
                                bytesToTransfer = bytesRemaining
                            Else
                                bytesToTransfer = pointsAvailable

                            End If

                            ' The copy is split across the end: first up to the end, then the rest
                            ' from 0, with the tail ending at that rest. Example: tail at N-50
                            ' with 80 to copy takes 50 plus 30, leaving the tail at 30. Crossing
                            ' the end puts the reader in the writer's pass, so the wrap counts are
                            ' equalised.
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
                                ' With the writer two or more passes ahead, the reader moves to
                                ' the same pass when the head is still beyond the new tail, or to
                                ' one pass behind otherwise. CalculateAvailablePoints then
                                ' measures the gap instead of reporting a full buffer.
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
                ' Publishes the tail as an interleaved position: this channel's tail times the
                ' DI155 enabled-channel count. It requires _Device to be a DI155.
                CType(_Device, DI155)._interleavedTailIndex = _tailIndex * CType(_Device, DI155)._channelsEnabled
                Dim bytesTransfered As Integer = size
                Return bytesTransfered
            Catch ex As Exception
                Return -1

            End Try
        End Function
#End Region

#Region "Additional Methods"
        ''' <summary>
        ''' In the same pass, the result is head - tail, never below 0. With the writer more than
        ''' one pass ahead, it is the full buffer. With the writer one pass ahead, it is the full
        ''' buffer if head &gt;= tail, else N - (tail - head). Example: tail at N-100 and head at
        ''' 100 gives 200. A reader ahead of the writer matches no case and returns -1.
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

#End Region
        ''' <summary>
        ''' Counts enabled channels among device indices 0 to 6, the same seven the SampleRate
        ''' setter writes.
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
        ''' Rounds 750000 / (channels * desired) to an integer n, clamps it to 75..65535, and
        ''' returns 750000 / (channels * n). Example: 3 channels at 700 gives n = 357 and about
        ''' 700.28. With no channel enabled the result is 0. A request small enough to push the
        ''' quotient past the Integer range makes CInt throw OverflowException.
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

    End Class
End Namespace
