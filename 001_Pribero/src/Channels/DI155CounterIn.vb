' Represents the counter input of a DI155 device: a reader over a ring buffer of Short samples, a
' Reset command sent over the device connection, and the device-wide sample rate. GetData and
' Available measure readable points with CalculateAvailablePoints while holding a lock on the
' device object. They compare the reader's _tailIndex and _previousWrapCount with _headIndex and
' _currentWrapCount. The range is fixed at 0..16384, so InputRange ignores writes and
' PossibleInputRanges holds that single entry. Setting SampleRate writes into all seven device
' channels, and reading it returns the achievable rate for the enabled-channel count.
Imports System.Collections.Generic
Imports Pribero.Devices


Namespace Channels

    Public Class DI155CounterIn
        Implements ICounter, IIn

        'Implementation of IIN for DI155Counter channel

        Friend Sub New(ByVal device As IDevice)
            ' The ring holds DEFAULT_DATA_BUFFER_SIZE points, and the wrap tests in GetData and
            ' CalculateAvailablePoints use the same constant.
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            'Initialize head and tail indices to 0
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _inputRange.Minimum = 0
            _inputRange.Maximum = 16384
            ' The list is built from _inputRange itself, so PossibleInputRanges has exactly one
            ' item, with the same bounds InputRange reports.
            _inputRangeList.Add(_inputRange)
            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _sampleRate = 100.0
        End Sub

#Region "DI155CounterInChannel Class Variables"
        Private _Device As IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double

        Private _DataRange As Range(Of Double) = New Range(Of Double)
        Private _inputRange As Range(Of Double) = New Range(Of Double)
        Private _inputRangeList As List(Of Range(Of Double)) = New List(Of Range(Of Double))
        Friend _channelBuffer As Short()
        ''' <summary>
        ''' Only GetData moves the read side, _tailIndex and _previousWrapCount. _headIndex and
        ''' _currentWrapCount are only read in this class.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0.0
#End Region


#Region "DI155CounterInChannel Properties"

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

        ''' <summary>
        ''' Writes are ignored, so the range stays at 0..16384 whatever is assigned.
        ''' </summary>
        Public Property InputRange() As Range(Of Double)
            Get
                Return _inputRange
            End Get
            Set(ByVal Value As Range(Of Double))
                'intentionaly nop
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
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

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Returns the achievable rate for the stored request, not the request itself. A
                ' stored value of zero or less makes the getter throw ArgumentException.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' There is one rate for the device. Indices 0 to 3 must be DI155AnalogVoltageIn, 4
                ' DI155DigitalIn, 5 DI155FrequencyIn and 6 DI155CounterIn. Otherwise CType throws
                ' after the earlier channels have already been changed.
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

#End Region

#Region "Additional Methods"

        Public Sub Reset() Implements ICounter.Reset
            ' Sends the three ASCII bytes R, 1 and carriage return through the DI155 connection,
            ' which needs _Device to be a DI155. When there is no connection it throws
            ' NotImplementedException and sends nothing.
            If _Device.Connection.IsConnected Then
                Dim data As String = "R1" & Chr(13)
                CType(_Device, DI155)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(data), 0, Len(data))
            Else
                Throw New NotImplementedException
            End If

        End Sub

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' Takes the device lock that GetData also uses, and caches the count in
                ' _Available.
                SyncLock _Device
                    _Available = CalculateAvailablePoints()

                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Blocks until size points have been copied into buffer from offset, taking whatever is
        ''' ready on each pass and re-checking immediately when nothing is. Counts are array
        ''' elements. T must accept Short values widened by Array.Copy. Returns size once complete
        ''' and -1 on any exception.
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
                    If pointsAvailable <= 0 Then

                    Else
                        SyncLock _Device
                            ' The copy is capped by both the remaining request and the ready
                            ' count. For example, 50 wanted with 200 ready copies 50 and ends the
                            ' loop.
                            If pointsAvailable > bytesRemaining Then
                                bytesToTransfer = bytesRemaining
                            Else
                                bytesToTransfer = pointsAvailable
                            End If

                            ' The copy is split across the end of the array: first up to the end,
                            ' then the remainder from index 0, leaving the tail at the remainder.
                            ' Crossing the end puts the reader in the writer's pass, so the wrap
                            ' counts are made equal.
                            If _tailIndex + bytesToTransfer > DEFAULT_DATA_BUFFER_SIZE Then
                                Dim firstPart As Integer = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, firstPart)
                                currentOffset += firstPart
                                Array.Copy(_channelBuffer, 0, buffer, currentOffset, bytesToTransfer - firstPart)
                                currentOffset += bytesToTransfer - firstPart
                                _tailIndex = bytesToTransfer - firstPart
                                _previousWrapCount = _currentWrapCount
                            ElseIf _tailIndex + bytesToTransfer = DEFAULT_DATA_BUFFER_SIZE Then
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, bytesToTransfer)
                                currentOffset += bytesToTransfer
                                _tailIndex = 0
                                _previousWrapCount = _currentWrapCount
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, bytesToTransfer)
                                currentOffset += bytesToTransfer
                                _tailIndex += bytesToTransfer
                                ' With the writer two or more passes ahead, the reader moves to
                                ' the same pass if the head is still beyond the new tail, or to
                                ' one pass behind otherwise. Later counts are then measured rather
                                ' than reported as a full buffer.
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
                ' Stores the tail as an interleaved position: this channel's tail times the DI155
                ' enabled-channel count.
                CType(_Device, DI155)._interleavedTailIndex = _tailIndex * CType(_Device, DI155)._channelsEnabled
                Dim bytesTransfered As Integer = size
                Return bytesTransfered
            Catch ex As Exception
                Return -1

            End Try
        End Function

        ''' <summary>
        ''' In the same pass, the result is head - tail, clamped at 0. With the writer more than one
        ''' pass ahead, it is the full buffer. With the writer one pass ahead, it is the full buffer
        ''' if head &gt;= tail, else N - (tail - head). Example: tail at N-40 and head at 60 gives
        ''' 100. A reader ahead of the writer returns -1.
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
        ''' Counts enabled channels among device indices 0 to 6. This count is the channel factor in
        ''' GetActualSampleRate.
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
        ''' Computes an integer divisor n = round(750000 / (channels * rate)), clamps it to
        ''' 75..65535, and returns 750000 / (channels * n). Example: 2 channels at 300 gives n =
        ''' 1250 and exactly 300. 1 channel at 5 gives 150000, clamped to 65535, for about 11.44.
        ''' With no channel enabled the result is 0.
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
