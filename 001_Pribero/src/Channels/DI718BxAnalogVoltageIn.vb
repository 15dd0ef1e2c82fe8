Imports System.Threading
Imports System.Threading.Thread
Imports System.Threading.Tasks.Task
Imports System.IO.Ports
Imports Pribero.Devices

Namespace Channels
    ''' <summary>
    ''' Analog input channel of a DI718Bx. Samples arrive in a 1,000,000-entry Int16 ring buffer and
    ''' GetData takes them out in order. The sample clock dividers live on the device and are shared
    ''' with every other channel on it.
    ''' </summary>
    Public Class DI718BxAnalogVoltageIn
        Implements IAnalogVoltage
        Implements IIn

#Region "Constructor"
        Public Sub New(ByVal device As IDevice)
            _Device = CType(device, DI718Bx)

            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _InputConfiguration = InputConfiguration.SingleEnded
            _OverSamplingFactor = 1.0
            ' The starting range is ±5 V, the first list entry, which gain index 0 selects.
            _InputRange = New Range(Of Double)
            _InputRange.Maximum = 5
            _InputRange.Minimum = -5
            _DataRange = New Range(Of Double)
            _DataRange.Maximum = 8192
            _DataRange.Minimum = -8192
            _DesiredInputRange = New Range(Of Double)
            _DesiredInputRange.Maximum = 5
            _DesiredInputRange.Minimum = -5
            _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
            _Offset = 0.0
            ' GetData and CalculateAvailablePoints use the same size both as the wrap point and as
            ' the full-buffer count.
            _ChannelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}

            _HeadIndex = 0
            _TailIndex = 0
            _CurrentWrapCount = 0
            _PreviousWrapCount = 0
            _Available = 0

            _GainIndex = 0
            _sampleRate = 100.0
            _ChannelCounter = 0.0
            ' The list is filled from the widest range down. GetInputRange depends on this order,
            ' because on a tie it keeps the earlier, wider entry. Entries are added only when
            ' _Device._PGHFlag is set; otherwise the list stays empty.
            _InputRangeList = New List(Of Range(Of Double))
            ' add input ranges to list starting with higherst range

            Dim range5 As New Range(Of Double)
            range5.Maximum = 5.0
            range5.Minimum = -5.0
            If _Device._PGHFlag Then
                _InputRangeList.Add(range5)
            Else
                'nothing to add
            End If

            Dim range2_5 As New Range(Of Double)
            range2_5.Maximum = 2.5
            range2_5.Minimum = -2.5
            If _Device._PGHFlag Then
                _InputRangeList.Add(range2_5)
            Else
                'nothing to add
            End If

            Dim range1_25 As New Range(Of Double)
            range1_25.Maximum = 1.25
            range1_25.Minimum = -1.25
            If _Device._PGHFlag Then
                _InputRangeList.Add(range1_25)
            Else
                'nothing to add
            End If

            Dim range0_625 As New Range(Of Double)
            range0_625.Maximum = 0.625
            range0_625.Minimum = -0.625
            If _Device._PGHFlag Then
                _InputRangeList.Add(range0_625)
            Else
                'nothing to add
            End If

            'read calibration information
            'temp values
            _GainCal = &H8000
            _OffsetCal = 0

            _ChannelNumber = 0
            'ready
        End Sub
#End Region

#Region "IAnalogVoltage and IIn things. Things outside the family that all channels need."
        '''<summary>
        '''Get/Set the Input Range so you can choose a specific input range. 
        '''</summary>
        Private _InputRange As Range(Of Double)
        ''' <summary>
        ''' Raw counts to volts through the slope and offset this channel computes at Start.
        ''' </summary>
        Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
            Return Helpers.ConvertToVolts(Of T, Y)(rawData, _Slope, _Offset)
        End Function

        Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(value As Range(Of Double))
                ' The value stored is the closest list entry, so reading InputRange back can
                ' differ from what was set. With an empty list GetInputRange throws here.
                _InputRange = GetInputRange(value)

                ' The span is split over 16384 counts, the width of DataRange (-8192..8192). For
                ' ±2.5 V: 5 / 16384 ≈ 0.000305 V per count.
                _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
            End Set
        End Property

        Private _InputRangeList As List(Of Range(Of Double))
        ''' <summary>
        ''' This returns the list field itself, so a caller's change to it alters what GetInputRange
        ''' chooses from.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IAnalogVoltage.PossibleInputRanges
            Get
                Return _InputRangeList
            End Get
        End Property
        Private _DataRange As Range(Of Double)
        Private _DesiredInputRange As Range(Of Double)
        Private _Slope As Double
        Private _Offset As Double
        Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property
        Private _Enabled As Boolean
        Public Property [Enabled] As Boolean Implements IAnalogVoltage.Enabled
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property
        Public ReadOnly Property Number As Integer Implements IAnalogVoltage.Number
            Get
                Return _ChannelNumber
            End Get
        End Property
        Private _OverSamplingFactor As Double
        Public Property OversamplingFactor As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(value As Double)
                _OverSamplingFactor = value
            End Set
        End Property
        Private _AcquisitionMethod As OversamplingMethod
        Public Property OversamplingMethod As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(value As OversamplingMethod)
                'only last point is avaliable for this device
                _AcquisitionMethod = Channels.OversamplingMethod.LastPoint
            End Set
        End Property

        Private _InputConfiguration As InputConfiguration
        Public Property InputConfiguration As InputConfiguration
            Get
                Return _InputConfiguration
            End Get
            Set(value As InputConfiguration)
                _InputConfiguration = value
            End Set
        End Property
#Region "Sample Rate"
        ''' <summary>The channel's current sample rate.</summary>
        Public Property SampleRate As Double Implements IAnalogVoltage.SampleRate
            Get
                'baseClockFrequency / ((clockDivider1count + 1) * ((number of scan list entries) + (number of samples to buffer before setting status bit) + clockDivider2count))
                _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * ((_Device._channelsEnabled + _Device._StorageEnabled) + _Device._ClockDivider(1)))
                ' The rate comes from device fields, so a rate set on any channel of the device
                ' shows here. Example: base clock 1,000,000 Hz, 4 channels, _StorageEnabled 2,
                ' dividers 19 and 44 give 1,000,000 / (20 × (6 + 44)) = 1000 Hz.
                Return _sampleRate
            End Get
            Set(value As Double)
                ' The result is not checked. A rejected rate leaves the dividers, and so the rate
                ' read back, unchanged.
                DeriveClockDividers(value)
                'Process the clock dividers
            End Set
        End Property
#End Region

#Region "Available"        
        Public ReadOnly Property Available As Integer Implements IAnalogVoltage.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property


#End Region

#Region "GetData"
        'Collect all data for one channel
        'offset into the channel
        'amount of data to put into the buffer

        Public Function GetData(Of T)(ByVal buffer() As T, offset As Integer, size As Integer) As Integer Implements IAnalogVoltage.GetData


            ' Copies size samples, oldest first, into buffer starting at offset, and returns size.
            ' When nothing is waiting the loop polls again at once, so the call returns only after
            ' size samples are moved or an exception occurs. Any exception returns -1, and samples
            ' already moved stay consumed.
            Dim numberOfPointsToBeMoved As Integer = size ' Count of data still to be moved
            Dim numberOfPointsRemaining As Integer = 0
            Dim firstCopyCount As Integer
            Dim availablePoints As Integer = 0
            Dim offSetInBuffer As Integer = offset

            Try
                Do While numberOfPointsToBeMoved > 0
                    ' Locking on the device object. Code that advances _HeadIndex and
                    ' _CurrentWrapCount must take the same lock for the indices and wrap counts to
                    ' be read as one state.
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
                        ' This is a second lock. The count taken under the first lock is the one
                        ' used for this copy.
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
                                ' Array.Copy widens Int16 into a wider primitive T such as Integer
                                ' or Double. A T it cannot widen to throws, and GetData returns
                                ' -1.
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
                                ' The tail has crossed the end, so the reader is now on the
                                ' writer's lap. Example: tail 999,500 and 1,000 points copy 500
                                ' from the end and 500 from the start, and the new tail is 500.
                                Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            ElseIf _TailIndex + numberOfPointsRemaining = DEFAULT_DATA_BUFFER_SIZE Then
                                'no wrap, just copy everything at once, tail to head
                                ' Copy to end of the buffer
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, offSetInBuffer, numberOfPointsRemaining)
                                offSetInBuffer += numberOfPointsRemaining
                                'no second copy

                                ' Update tail index, and wrap
                                _TailIndex = 0
                                ' The tail lands exactly on the end, so it restarts at 0 and the
                                ' reader joins the writer's lap.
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
                                        ' The writer is two or more laps ahead, which
                                        ' CalculateAvailablePoints reports as a full buffer. The
                                        ' reader's lap count is moved up toward the writer's.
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
                ' Converts the per-channel tail into a position in the device's interleaved
                ' stream. Tail 500 with 4 channels enabled gives 2000. It is written only once the
                ' loop has finished.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                firstCopyCount = size
                Return firstCopyCount
            Catch ex As Exception
                Return -1
            End Try

        End Function
        Friend _ChannelBuffer() As Int16 'shared channel storage ' 1 second minimum
        Friend _ChannelNumber As Integer
        Friend _HeadIndex As Integer = 0
        Friend _TailIndex As Integer = 0
        Friend _CurrentWrapCount As Integer = 0
        Friend _PreviousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        ''' <summary>
        ''' Counts samples waiting between tail and head. On the same lap it is head - tail. With
        ''' the writer one lap ahead it is 1,000,000 - (tail - head); for example, tail 999,000 and
        ''' head 500 give 1,500. If the head has reached the tail, the full buffer is reported. With
        ''' the writer two or more laps ahead it is also the full buffer. If the reader is ahead of
        ''' the writer, it is -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            ' Read once, so every comparison below uses the same value.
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

#End Region

#End Region

#Region "IAnalogVoltage and IIn things specific to this channel"
        ''' <summary>
        ''' Picks the entry whose Maximum is nearest the requested Maximum. When two are equally
        ''' near, the nearer Minimum wins, and on a full tie the earlier entry stays. Example: with
        ''' a requested maximum of 2.0 the distances are 3, 0.5, 0.75 and 1.375, giving ±2.5 and
        ''' _GainIndex 1. The parameter hides the _DesiredInputRange field, which is left unchanged.
        ''' </summary>
        Private Function GetInputRange(_DesiredInputRange As Range(Of Double)) As Range(Of Double)
            'examine all gain ranges
            Dim index As Integer = 0
            ' Reset before the search. It ends as the index of the returned entry in
            ' _InputRangeList.
            _GainIndex = 0
            Dim bestRange As Range(Of Double) = _InputRangeList(0)
            Dim gainVal As Double = Math.Abs(bestRange.Maximum - _DesiredInputRange.Maximum)
            Dim gainValMin As Double = Math.Abs(bestRange.Minimum - _DesiredInputRange.Minimum)
            For Each gainRange As Range(Of Double) In _InputRangeList
                'if the abolute differnce between this gain and the range is smaller than the previous one, use it
                If gainVal > Math.Abs(gainRange.Maximum - _DesiredInputRange.Maximum) Then
                    bestRange = gainRange
                    _GainIndex = index
                    'update test values to ensure best value is used
                    gainVal = Math.Abs(bestRange.Maximum - _DesiredInputRange.Maximum)
                    gainValMin = Math.Abs(bestRange.Minimum - _DesiredInputRange.Minimum)
                    'special case: if both maximum and minimum are the same, favor the one that is in the negative direction. For example, o to 10 is favored over -10 to 0
                ElseIf gainVal = Math.Abs(gainRange.Maximum - _DesiredInputRange.Maximum) Then
                    If gainValMin > Math.Abs(gainRange.Minimum - _DesiredInputRange.Minimum) Then
                        bestRange = gainRange
                        _GainIndex = index
                        'update test values to ensure best value is used
                        gainVal = Math.Abs(bestRange.Maximum - _DesiredInputRange.Maximum)
                        gainValMin = Math.Abs(bestRange.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If

                index = index + 1
            Next gainRange
            'Done
            Return bestRange
        End Function
        Friend _GainIndex As Integer
        Friend _sampleRate As Double = 0
        Private _ChannelCounter As Double
        Private _Device As DI718Bx

        Private _PGHFlag As Boolean 'this flag chooses wich version of the DI718B is running
        Private _GainCal As Integer
        Private _OffsetCal As Integer
        Friend _CalConstant0 As Integer = 32768
        Friend _CalConstant1 As Integer = 32768
        Friend _CalConstant2 As Integer = 32768
        Friend _CalConstant3 As Integer = 32768

        ''' <summary>
        ''' Tries each divider1, solves divider2 for it, keeps the pair whose rate is nearest
        ''' requestedRate, and stores that pair in _Device._ClockDivider. Returns 0 on success, or
        ''' -1 on a rejected rate or an exception.
        ''' </summary>
        Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
            'works for DI718Bx

            Try
                ' A rate of 0 passes this check. The division then gives infinity in Double, CInt
                ' throws, and the catch returns -1 with the dividers unchanged.
                If requestedRate < 0 Or _Device.ChannelsEnabled < 1 Then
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

                tempTotalSampleRate = (_Device._BaseClockFrequency / requestedRate) / ((_Device.ChannelsEnabled + _Device._StorageEnabled) + divider2) - 1 'Divider2
                'If DI4710 (legacy hardware, PGH terminal type). the maximum ng divider is 12
                If _Device._PGHFlag = True Or tempTotalSampleRate < 13 Then
                    ' tempTotalSampleRate is the divider1 needed when divider2 is 0. Example with
                    ' _PGHFlag false: base 1,000,000 Hz, 6 channel-plus-storage slots and 1000 Hz
                    ' give 1,000,000 / 1000 / 6 - 1 ≈ 165.7. The search therefore runs from 13 and
                    ' stops at divider1 19 and divider2 44, which give exactly 1000 Hz.
                    For divider1 = 0 To 255
                        ' Math.Round rounds halves to even, so 56.5 becomes 56.
                        divider2 = CInt(Math.Round((_Device._BaseClockFrequency / requestedRate) / (divider1 + 1) - (_Device.ChannelsEnabled + _Device._StorageEnabled)))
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
                            ' pairs. lowestDiff starts at the base clock frequency. A pair off by
                            ' that much or more is never chosen, and if none is closer, both
                            ' dividers stay 0.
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

                ' These dividers are device-wide, so this changes the rate of every channel on the
                ' device.
                _Device._ClockDivider(0) = bestDivider1 'divider1
                _Device._ClockDivider(1) = bestDivider2 'total divider2 for all channels
                'This is the new sample rate.. 
                newSampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + bestDivider2) * (bestDivider1 + 1))
                If newSampleRate > 0 Then
                    requestedRate = newSampleRate
                    ' The achieved rate is stored, and it can differ from the one requested.
                    _Device._SampleRate = newSampleRate
                Else
                    'Exception occurred
                    Return -1
                End If
                Return 0

            Catch ex As Exception
                Return -1
            End Try
        End Function
#End Region

    End Class
End Namespace
