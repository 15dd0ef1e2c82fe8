' Reads the counter channel of a DI149 device from a circular Int16 buffer. After construction,
' this class only reads the head index and the head wrap count. Available and GetData take a lock
' on the shared device object, compute the ready count from the positions and wrap counters, copy
' points out and advance the tail. SampleRate shares one requested rate across all eleven device
' channels and reports it rounded to 750000 over an integer divisor suited to the enabled-channel
' count. Reset writes a short ASCII command to the device connection.
Imports System.Threading
Imports Pribero.Devices

Namespace Channels
    Public Class DI149CounterIn : Implements ICounter, IIn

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
        ''' Holds DEFAULT_DATA_BUFFER_SIZE counts. The unread ones run from _tailIndex up to, but
        ''' not including, _headIndex, and continue at index 0 past the end.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        Friend _currentWrapCount As Integer = 0
        ''' <summary>
        ''' Lap counters for head and tail. CalculateAvailablePoints picks its rule from whether
        ''' they are equal, one apart or further apart.
        ''' </summary>
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0

        Friend _sampleRate As Double = 0.0
#End Region

#Region "Constructors"
        Friend Sub New(ByVal device As IDevice)
            ' An upper bound of size - 1 yields exactly DEFAULT_DATA_BUFFER_SIZE elements, the
            ' length GetData wraps at.
            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0
            ' local variables initializations
            'acquisition
            _OverSamplingFactor = 1.0
            'unitsrange
            _UnitsRange.Minimum = 0
            _UnitsRange.Maximum = 16384
            'input level
            _InputLevel.Minimum = 0
            _InputLevel.Maximum = 16384
            'input range 
            _InputRange.Minimum = 0
            _InputRange.Maximum = 16384
            'datarange
            _DataRange.Minimum = 0
            _DataRange.Maximum = 16384
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            ' Requested rate only; it is read back through GetActualSampleRate.
            _sampleRate = 100.0
        End Sub
#End Region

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
        Public Property InputRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Pribero.Channels.Range(Of Double))
            End Set
        End Property

        ''' <summary>
        ''' Builds a new one-entry list holding the current input range on each call.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Pribero.Channels.Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Dim i As New List(Of Range(Of Double))
                i.Add(_InputRange)
                Return i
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
                ' Converts the stored request on read. The result is 0 if no channel is enabled,
                ' and an ArgumentException is thrown if the request is not positive.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Setting the rate through the counter changes the request on every channel, using
                ' fixed casts by index. A channel of another type throws InvalidCastException
                ' after the earlier channels were already updated.
                Dim i As Integer
                For i = 0 To 7
                    CType(_Device.Channels(i), DI149AnalogVoltageIn)._sampleRate = value
                Next i
                CType(_Device.Channels(8), DI149DigitalIn)._sampleRate = value
                CType(_Device.Channels(9), DI149FrequencyIn)._sampleRate = value
                CType(_Device.Channels(10), DI149CounterIn)._sampleRate = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Pribero.Channels.Range(Of Double) Implements ICounter.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Sub Reset() Implements ICounter.Reset
            ' The command is "R1" followed by a carriage return, three characters in all.
            Dim returnMessage As String = "R1" & vbCr
            ' Len of the string equals the byte count because ASCII encodes one byte per
            ' character. The cast requires the device to be a DI149, and the write goes to its
            ' _Connection without taking the device lock.
            CType(_Device, DI149)._Connection.Write(System.Text.Encoding.ASCII.GetBytes(returnMessage), 0, Len(returnMessage))
        End Sub

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                SyncLock (_Device)
                    ' Uses the same lock object as GetData, so the count never mixes indices from
                    ' before and after a copy.
                    _Available = CalculateAvailablePoints()
                    'get the number of available points in the circular buffer
                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Fills buffer from offset with exactly size counts. It polls without delay whenever none
        ''' are ready, so it returns only when size points have been copied or an exception occurs.
        ''' Afterwards it sets the device's interleaved tail to this tail times the enabled-channel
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
                    ' Negative and zero counts both lead straight back to the top of the loop;
                    ' nothing here times out.
                    If availablePoints < 0 Then
                        Continue While
                    ElseIf availablePoints = 0 Then
                        'no points available; do nothing, this is not necessarily an error
                        Continue While
                    End If

                    ' Second lock, for the copy. The transfer is capped by the earlier count and
                    ' by what is still requested; for example, 40 ready and 25 requested copies
                    ' 25.
                    SyncLock (_Device)
                        'determine how many points are available in the circular buffer
                        If (availablePoints > sizeRemaining) Then
                            bytesTransferred = sizeRemaining
                        Else
                            bytesTransferred = availablePoints
                        End If

                        ' Two-part copy: first the points up to the end of the buffer, then the
                        ' rest from index 0. The tail ends at the number copied from the start.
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
                                ' Runs only after a gap of two or more laps. The previous count is
                                ' pulled to the head's lap if the head is still ahead of the tail,
                                ' otherwise to one lap behind, so later counts come from the index
                                ' arithmetic again.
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

                ' Returns size once everything is copied. The catch returns -1; points copied
                ' before the failure stay in buffer, and the tail has already moved past them.
                distance = size
                Return distance
            Catch ex As Exception

                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Ready-point count from the indices and lap counters, called under the device lock.
        ''' Returns -1 when the previous lap count is ahead of the current one, or on an exception.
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

                    ' The head at or past the tail one lap later means the tail has been
                    ' overtaken, so the full buffer is reported.
                    If (_headIndex >= _tailIndex) Then
                        'data has not been lost ?
                        Return DEFAULT_DATA_BUFFER_SIZE
                    End If

                    ' The head has wrapped but not reached the tail. With buffer size N, the tail
                    ' at N-4 and the head at 6 give N - (N-10) = 10 points: 4 before the end and 6
                    ' after.
                    Dim availableSamples As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                    If (availableSamples < 0) Then
                        availableSamples = 0
                    End If
                    Return availableSamples
                End If

                Return -1
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Private Function GetScanListSize() As Integer
            Dim i As Integer
            Dim scanListSize As Integer = 0
            ' Counts all eleven device channels that are enabled, this one included.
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
                    ' Rounds to the nearest Integer divisor of 750000; for example, 300 Hz gives
                    ' 2500 and reads back as exactly 300 Hz.
                    divisor = 750000.0 / _desiredSampleRate
                    ' The minimum divisor grows by 75 per enabled channel. With all 11 enabled it
                    ' is 825, so no request reads back above about 909.09 Hz. The 65535 cap keeps
                    ' the lowest reading at about 11.44 Hz.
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
                ' Rejects non-positive requests, and the SampleRate getter passes the exception
                ' on.
                Throw New System.ArgumentException()
            End If
        End Function

    End Class
End Namespace
