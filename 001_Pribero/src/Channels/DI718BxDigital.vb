Imports System.Threading
Imports System.Threading.Thread
Imports System.Threading.Tasks.Task
Imports System.IO.Ports
Imports Pribero.Devices

Namespace Channels

    ''' <summary>
    ''' Digital port channel of a DI718Bx with a fixed 0..255 range. Buffering, GetData and the
    ''' divider search work as in DI718BxAnalogVoltageIn, against the same device dividers.
    ''' </summary>
    Public Class DI718BxDigital
        Implements IDigital
        Implements IIn
        Implements IOut

#Region "Constructor"
        Public Sub New(ByVal device As IDevice)

            _Device = CType(device, DI718Bx)

            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _InputRange = New Range(Of Double)
            _InputRange.Maximum = 255
            _InputRange.Minimum = 0
            _inputRangeList = New List(Of Range(Of Double))
            ' The list holds the same object as _InputRange, so a change to one shows in the
            ' other.
            _inputRangeList.Add(_InputRange)
            _DataRange = New Range(Of Double)
            _DataRange.Maximum = 255
            _DataRange.Minimum = 0
            _Slope = 1.0
            _Offset = 0.0
            ' GetData and CalculateAvailablePoints use the same size for wrapping and for the full
            ' count.
            _ChannelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            'reset the IO channel counters. Indexes used for this channel
            _HeadIndex = 0
            _TailIndex = 0
            _CurrentWrapCount = 0
            _PreviousWrapCount = 0
            _Available = 0

            'ready
        End Sub
#End Region

        Private _Device As DI718Bx
        Private _Enabled As Boolean

        Private _AcquisitionMethod As OversamplingMethod

        Private _OverSamplingFactor As Double

        Private _InputRange As Range(Of Double)

        Private _inputRangeList As List(Of Range(Of Double)) = New List(Of Range(Of Double))

        Private _DataRange As Range(Of Double)
        Private _DesiredInputRange As Range(Of Double)
        Private _Slope As Double
        Private _Offset As Double
        Friend _ChannelBuffer() As Int16 'shared channel storage
        Friend _ChannelNumber As Integer
        Friend _HeadIndex As Integer = 0
        Friend _TailIndex As Integer = 0
        Friend _CurrentWrapCount As Integer = 0
        Friend _PreviousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0

#Region "DigitalInPort Implementation"

        ''' <summary> Report input min and max values as floating point values. </summary>
        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange

            Get
                Return _DataRange
            End Get
        End Property

        Public Property InputRange As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(value As Range(Of Double))

            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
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
                Return _ChannelNumber
            End Get
        End Property

        Public Property OversamplingFactor As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(value As Double)
                _OverSamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(value As OversamplingMethod)
                'only last point is avaliable for this device
                _AcquisitionMethod = Channels.OversamplingMethod.LastPoint
            End Set
        End Property

        ''' <summary>Rate calculated from the clock dividers.</summary>
        Public Property SampleRate As Double Implements IChannel.SampleRate
            Get
                ' The rate is read from device fields, so it reflects dividers set by any channel.
                ' Example: dividers 19 and 44 with 6 channel-plus-storage slots and a 1,000,000 Hz
                ' clock give 1000 Hz.
                _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * ((_Device._channelsEnabled + _Device._StorageEnabled) + _Device._ClockDivider(1)))
                Return _sampleRate
            End Get
            Set(value As Double)
                ' The result is not checked. A rejected rate leaves the dividers unchanged.
                DeriveClockDividers(value)
            End Set
        End Property

        Public Property Direction As IODirection Implements IDigital.Direction
            Get

            End Get
            Set(value As IODirection)

            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property

        ''' <summary>
        ''' Polls without waiting until size samples are moved, then returns size. Any exception
        ''' returns -1, and samples already moved stay consumed. T must be a type Array.Copy can
        ''' widen Int16 into.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T,  offset As Integer,  size As Integer) As Integer Implements IIn.GetData

            Dim numberOfPointsToBeMoved As Integer = size ' Count of data still to be moved
            Dim numberOfPointsRemaining As Integer = 0
            Dim firstCopyCount As Integer
            Dim availablePoints As Integer = 0
            Dim offSetInBuffer As Integer = offset

            Try
                Do While numberOfPointsToBeMoved > 0
                    ' Lock on the device object. The code that advances _HeadIndex and
                    ' _CurrentWrapCount needs the same lock.
                    SyncLock _Device
                        availablePoints = CalculateAvailablePoints()
                    End SyncLock

                    If availablePoints < 0 Then
                        'error data was lost
                        Dim i As Integer = 0
                    ElseIf availablePoints = 0 Then
                        'no data available
                        Dim i As Integer = 0
                    Else
                        SyncLock _Device
                            If availablePoints > numberOfPointsToBeMoved Then
                                numberOfPointsRemaining = numberOfPointsToBeMoved
                            Else
                                numberOfPointsRemaining = availablePoints
                            End If
                            If numberOfPointsRemaining < 0 Then
                                Dim i As Integer = 0
                            End If
                            'Time to do the actual data move
                            'What do we need to copy, from the tail end of the buffer to the end of the buffer?
                            'or
                            'From the tail to the head.??
                            If _TailIndex + numberOfPointsRemaining > DEFAULT_DATA_BUFFER_SIZE Then
                                ' Copy to end of the buffer
                                firstCopyCount = DEFAULT_DATA_BUFFER_SIZE - _TailIndex
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, offSetInBuffer, firstCopyCount)
                                'offset moves firstCopyCount points
                                offSetInBuffer += firstCopyCount
                                ' Copy remaining from start of ChannelBuffer to buffer 
                                Dim secondCopyCount As Integer = numberOfPointsRemaining - firstCopyCount
                                If secondCopyCount <= 0 Then
                                    Dim i As Integer = 0
                                End If
                                Array.Copy(_ChannelBuffer, 0, buffer, offSetInBuffer, secondCopyCount)
                                offSetInBuffer += secondCopyCount
                                ' Update tail index (secondCopyCount), and wrap
                                _TailIndex = numberOfPointsRemaining - firstCopyCount
                                ' The tail crossed the end. Example: tail 999,900 and 300 points
                                ' copy 100, then 200, and the new tail is 200. The reader joins
                                ' the writer's lap.
                                Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            ElseIf _TailIndex + numberOfPointsRemaining = DEFAULT_DATA_BUFFER_SIZE Then
                                'no wrap, just copy everything at once, tail to head
                                ' Copy to end of the buffer
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, offSetInBuffer, numberOfPointsRemaining)
                                offSetInBuffer += numberOfPointsRemaining
                                'no second copy

                                ' Update tail index, and wrap
                                _TailIndex = 0
                                Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            Else
                                ' copy tail to head
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, offSetInBuffer, numberOfPointsRemaining)
                                'offset moves numberOfPointsRemaining points
                                offSetInBuffer += numberOfPointsRemaining
                                'offset into the channelBuffer  + copyCount.. 
                                _TailIndex = _TailIndex + numberOfPointsRemaining

                                'check previous .vs. current for wrapped data
                                If (_PreviousWrapCount + 1 < _CurrentWrapCount) Then
                                    'catch up
                                    If _HeadIndex > _TailIndex Then
                                        _PreviousWrapCount = _CurrentWrapCount
                                    Else
                                        _PreviousWrapCount = _CurrentWrapCount - 1
                                    End If
                                End If
                            End If
                            numberOfPointsToBeMoved -= numberOfPointsRemaining
                            numberOfPointsRemaining = 0
                        End SyncLock
                    End If
                Loop
                ' Tail times channels enabled gives the position in the device's interleaved
                ' stream: 500 × 2 = 1000.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                firstCopyCount = size
                Return firstCopyCount
            Catch ex As Exception
                Return -1
            End Try

        End Function


#Region "Output Channel"
        Public Function SetData(Of T)(ByVal buffer() As T,  offset As Integer,  size As Integer) As Integer Implements IOut.SetData

        End Function
#End Region
#End Region

#Region "Sample Rate"


        ''' <summary>
        ''' Same search as the analog channel, but only the dividers are written;
        ''' _Device._SampleRate is left as it was. Returns 0 on success or -1.
        ''' </summary>
        Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
            'works for DI718Bx

            Try
                ' A rate of 0 gets past this check. CInt of the infinite quotient then throws, and
                ' the catch returns -1.
                If requestedRate < 0 Or _Device._channelsEnabled < 1 Then
                    'Inavlid sample rate
                    Return -1
                End If

                Dim tempTotalSampleRate As Double
                Dim difference As Double
                Dim divider1 As Integer = 0 'clock divider1 [0..255]
                Dim divider2 As Integer = 0 'clock divider2 [0..32767]
                Dim lowestDiff As Double = 0
                lowestDiff = _Device._BaseClockFrequency 'used to find the lowest difference from requested rate
                Dim newSampleRate As Double = 0.0
                Dim bestDivider1 As Integer = 0
                Dim bestDivider2 As Integer = 0
                'Connect the clock, the number of channels and the interpacket gap time to recalculate the clock dividers
                'the 718 takes 2 clock cycles to load each packet into storage, this gives a minimum combined divider pair value of 
                'the highest resulution available.

                tempTotalSampleRate = (_Device._BaseClockFrequency / requestedRate) / ((_Device._channelsEnabled + _Device._StorageEnabled) + divider2) - 1 'Divider2
                'If DI4710 (legacy hardware, PGH terminal type). the maximum ng divider is 12
                If _Device._PGHFlag = True Or tempTotalSampleRate < 13 Then
                    ' The search starts at divider1 0 when the device's _PGHFlag is set or the
                    ' divider1 needed with divider2 = 0 is below 13. Otherwise it starts at 13,
                    ' where divider2 is clamped only from above.
                    For divider1 = 0 To 255
                        ' Math.Round rounds halves to even.
                        divider2 = CInt(Math.Round((_Device._BaseClockFrequency / requestedRate) / (divider1 + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                        If divider2 > 32767 Then
                            divider2 = 32767
                        ElseIf divider2 < 0 Then
                            divider2 = 0
                        End If

                        newSampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + divider2) * (divider1 + 1))

                        'do the actual difference calc.
                        difference = Math.Abs(newSampleRate - requestedRate)
                        'check tp see if this pair is close
                        If difference < lowestDiff Then
                            ' Strict less-than keeps the lowest divider1 among equally close
                            ' pairs. An exact match ends the search.
                            lowestDiff = difference
                            bestDivider2 = divider2
                            bestDivider1 = divider1
                        End If
                        'if calculated rate matches the requested rate, use it and quit
                        If lowestDiff = 0 Then Exit For
                    Next divider1
                Else
                    'The DI4710, the prototype device. It did not use a base divider for the ng counter
                    For divider1 = 13 To 255
                        'iterate only through divider 1, d2 can be calculated. the best value is determined by using the lowest deviation from the desired value
                        divider2 = CInt(Math.Round((_Device._BaseClockFrequency / requestedRate) / (divider1 + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                        If divider2 > 32767 Then
                            divider2 = 32767
                        ElseIf divider2 < 0 Then
                            divider2 = 0
                        End If
                        'the D2 value is solved. This is the combined divider value, use it to get the sample rate, use that to check for best combination
                        newSampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + divider2) * (divider1 + 1))
                        difference = Math.Abs(newSampleRate - requestedRate)
                        If difference < lowestDiff Then
                            lowestDiff = difference
                            bestDivider2 = divider2
                            bestDivider1 = divider1
                        End If
                        If lowestDiff = 0 Then Exit For 'if calculated rate matches the requested rate, use it and quit
                    Next divider1
                End If

                ' These dividers are shared by every channel on the device.
                _Device._ClockDivider(0) = bestDivider1 'divider1
                _Device._ClockDivider(1) = bestDivider2 'total divider2 for all channels
                Return 0

            Catch ex As Exception

                Return -1
            End Try
        End Function


#End Region

        ''' <summary>
        ''' Counts waiting samples. On the same lap it is head - tail. With the writer one lap ahead
        ''' it is 1,000,000 - (tail - head), or the full buffer once the head reaches the tail. Two
        ''' or more laps ahead gives the full buffer, and a reader ahead of the writer gives -1.
        ''' Example: tail 999,000 and head 500, one lap ahead, give 1,500.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            ' Read once, so all the branches agree.
            Dim _PreviousWrapCount As Integer = Me._PreviousWrapCount

            If _PreviousWrapCount = _CurrentWrapCount Then
                Return (_HeadIndex - _TailIndex)
                'if headIndex and tailIndex are equal, this returns a value of 0
            ElseIf _PreviousWrapCount < _CurrentWrapCount - 1 Then
                Return DEFAULT_DATA_BUFFER_SIZE
            ElseIf _PreviousWrapCount < _CurrentWrapCount Then
                If (_HeadIndex >= _TailIndex) Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                Else
                    Return DEFAULT_DATA_BUFFER_SIZE - (_TailIndex - _HeadIndex)
                End If
            Else
                Return -1
            End If


        End Function



    End Class
End Namespace
