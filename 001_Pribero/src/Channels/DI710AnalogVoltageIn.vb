' A per-channel analog voltage input for a DI710 device: it keeps a table of selectable gain
' ranges, snaps a requested range to the nearest entry, and turns that range into a
' volts-per-count slope. Samples are read from a ring buffer that other code fills, using head and
' tail indexes plus wrap counters to tell how much is unread. Sample rates are changed by
' searching for the pair of clock dividers that gets closest to the request, and read back by
' recomputing the rate from those dividers. The device object is both the store for the clock
' settings that all its channels share and the lock that guards buffer reads.
Imports Pribero.Devices

Namespace Channels
    Public Class DI710AnalogVoltageIn
        Inherits System.Object
        Implements IAnalogVoltage, IIn
        ''' <summary>
        ''' Owning device; it is the lock object for buffer reads and holds the base clock, the two
        ''' clock dividers and the enabled-channel and storage counts that the sample-rate code
        ''' reads and writes.
        ''' </summary>
        Private _Device As DI710
        Private _Enabled As Boolean
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As Range(Of Double)
        Private _DataRange As Range(Of Double)
        Private _DesiredInputRange As Range(Of Double)
        ''' <summary>
        ''' Volts per raw count: the span of the current input range over 16384 counts, which
        ''' matches _DataRange's -8192..8192, so ±10 V gives 20 / 16384, about 0.00122 V per count.
        ''' </summary>
        Private _Slope As Double
        Private _Offset As Double
        ''' <summary>
        ''' Ring buffer of DEFAULT_DATA_BUFFER_SIZE samples; _HeadIndex is the write position,
        ''' _TailIndex the next sample GetData copies, and the two wrap counts say which pass over
        ''' the buffer each index is on. These are Friend so other code in the assembly can fill the
        ''' buffer; nothing in this class advances the head or _CurrentWrapCount.
        ''' </summary>
        Friend _ChannelBuffer() As Short
        Friend _ChannelNumber As Integer
        Friend _HeadIndex As Integer = 0
        Friend _TailIndex As Integer = 0
        Friend _CurrentWrapCount As Integer = 0
        Friend _PreviousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Private _InputRangeList As List(Of Range(Of Double))
        ''' <summary>
        ''' Position in _InputRangeList of the range GetInputRange last picked.
        ''' </summary>
        Friend _GainIndex As Integer
        Friend _sampleRate As Double = 0
        Private _ChannelCounter As Double
        Private _PGHFlag As Boolean
        Private _GainCal As Integer
        Private _OffsetCal As Integer
        Friend _CalConstant0 As Integer = 32768
        Friend _CalConstant1 As Integer = 32768
        Friend _CalConstant2 As Integer = 32768
        Friend _CalConstant3 As Integer = 32768
        Private _InputConfiguration As InputConfiguration

        Public Sub New(ByVal device As IDevice)
            ' CType throws InvalidCastException for any device that is not a DI710, so
            ' construction fails rather than building a channel for another device type.
            _Device = CType(device, DI710)
            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _InputConfiguration = InputConfiguration.SingleEnded
            _OverSamplingFactor = 1
            _InputRange = New Range(Of Double)
            With _InputRange
                .Maximum = 10
                .Minimum = -10
            End With
            _DataRange = New Range(Of Double)
            With _DataRange
                .Maximum = 8192
                .Minimum = -8192
            End With
            _DesiredInputRange = New Range(Of Double)
            With _DesiredInputRange
                .Maximum = 10
                .Minimum = -10
            End With
            ' The slope is set from the default ±10 V range here, so conversions work before any
            ' range is assigned.
            _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
            _Offset = 0
            ' Indexes run 0..DEFAULT_DATA_BUFFER_SIZE - 1, which is why the read code treats
            ' reaching DEFAULT_DATA_BUFFER_SIZE as wrapping to 0.
            ReDim _ChannelBuffer(DEFAULT_DATA_BUFFER_SIZE - 1)
            _HeadIndex = 0
            _TailIndex = 0
            _CurrentWrapCount = 0
            _PreviousWrapCount = 0
            _Available = 0
            _GainIndex = 0
            _sampleRate = 100
            _ChannelCounter = 0
            _InputRangeList = New List(Of Range(Of Double))
            Dim r10 As New Range(Of Double)
            With r10
                .Maximum = 10
                .Minimum = -10
            End With
            ' The device's _PGHFlag picks one of two four-entry tables: ±10, ±5, ±2.5, ±1.25 V
            ' when set, and ±10, ±1, ±0.1, ±0.01 V when not. In both cases entry 0 is ±10 V and
            ' the list is not empty, which GetInputRange relies on when it reads entry 0.
            If _Device._PGHFlag Then
                _InputRangeList.Add(r10)
            End If
            Dim r05 As New Range(Of Double)
            With r05
                .Maximum = 5
                .Minimum = -5
            End With
            If _Device._PGHFlag Then
                _InputRangeList.Add(r05)
            End If
            Dim r025 As New Range(Of Double)
            With r025
                .Maximum = 2.5
                .Minimum = -2.5
            End With
            If _Device._PGHFlag Then
                _InputRangeList.Add(r025)
            End If
            Dim r0125 As New Range(Of Double)
            With r0125
                .Maximum = 1.25
                .Minimum = -1.25
            End With
            If _Device._PGHFlag Then
                _InputRangeList.Add(r0125)
            End If
            Dim r01 As New Range(Of Double)
            With r01
                .Maximum = 10
                .Minimum = -10
            End With
            If Not _Device._PGHFlag Then
                _InputRangeList.Add(r01)
            End If
            Dim r1 As New Range(Of Double)
            With r1
                .Maximum = 1
                .Minimum = -1
            End With
            If Not _Device._PGHFlag Then
                _InputRangeList.Add(r1)
            End If
            Dim r0_1 As New Range(Of Double)
            With r0_1
                .Maximum = 0.1
                .Minimum = -0.1
            End With
            If Not _Device._PGHFlag Then
                _InputRangeList.Add(r0_1)
            End If
            Dim r0_01 As New Range(Of Double)
            With r0_01
                .Maximum = 0.01
                .Minimum = -0.01
            End With
            If Not _Device._PGHFlag Then
                _InputRangeList.Add(r0_01)
            End If
            _GainCal = 32768
            _OffsetCal = 0
            _ChannelNumber = 0
        End Sub
        ''' <summary>
        ''' Raw counts to volts through the slope and offset this channel computes at Start.
        ''' </summary>
        Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
            Return Helpers.ConvertToVolts(Of T, Y)(rawData, _Slope, _Offset)
        End Function

        Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get

                Return _InputRange
            End Get
            Set(ByVal Value As Range(Of Double))
                ' The request is snapped to the nearest supported range, so the value read back
                ' can differ: asking for ±3 V on a device with _PGHFlag set yields ±2.5 V. The
                ' slope is recomputed from the snapped range, not from the request.
                _InputRange = GetInputRange(Value)
                _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IAnalogVoltage.PossibleInputRanges
            Get
                ' The live list is returned, so a caller that changes it changes what
                ' GetInputRange can choose from.
                Return _InputRangeList
            End Get
        End Property
        Public ReadOnly Property DataRange() As Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property
        Public Property Enabled() As Boolean Implements IAnalogVoltage.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IAnalogVoltage.Number
            Get
                Return _ChannelNumber
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal Value As Double)
                _OverSamplingFactor = Value
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal Value As OversamplingMethod)
                ' Whatever value is passed, the stored method stays LastPoint.
                _AcquisitionMethod = OversamplingMethod.LastPoint
            End Set
        End Property
        Public Property InputConfiguration() As InputConfiguration
            Get
                Return _InputConfiguration
            End Get
            Set(Value As InputConfiguration)
                _InputConfiguration = Value
            End Set
        End Property

        Public Property SampleRate() As Double Implements IAnalogVoltage.SampleRate
            Get
                ' Recomputed from the device's dividers on each read, so it shows the rate
                ' actually achieved. With a base clock of 1,000,000, divider 0 at 19, four
                ' channels, no storage and divider 1 at 46: 1,000,000 / (20 × 50) = 1000.
                _sampleRate = (_Device._BaseClockFrequency) / (((_Device._ClockDivider(0)) + 1) * ((_Device._channelsEnabled + _Device._StorageEnabled) + _Device._ClockDivider(1)))
                Return _sampleRate
            End Get
            Set(ByVal Value As Double)
                ' The result code of DeriveClockDividers is dropped; on a negative rate or no
                ' enabled channels the dividers are left as they were.
                DeriveClockDividers(Value)
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IAnalogVoltage.Available
            Get
                'DI710 is always passively acquiring so always check for newly acquired
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property

        ''' <summary>
        ''' Copies size samples into buffer starting at offset, polling until enough have arrived,
        ''' so it does not return while data is still short. It returns size, or -1 when Array.Copy
        ''' throws, for example when buffer is too small or T cannot take a widened Short.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IAnalogVoltage.GetData
            Try
                Dim s As Integer = size
                Dim n As Integer = 0
                Dim avail As Integer = 0
                Dim firstPart As Integer = 0
                Dim secondPart As Integer = 0
                Dim bufferOffset As Integer = offset
                While (s > 0)
                    SyncLock _Device
                        ' Availability is read under the device lock and the lock is released
                        ' before copying; the head can only move forward in between, so the count
                        ' read here is not too large.
                        avail = CalculateAvailablePoints()
                    End SyncLock
                    If avail < 0 Then
                        ' Inconsistent wrap state, poll again
                    ElseIf avail = 0 Then
                        ' Nothing new yet, poll again
                    Else
                        SyncLock _Device
                            ' Takes no more than is still wanted: with 500 available and 200 still
                            ' wanted, n is 200.
                            If avail > s Then n = s Else n = avail
                            ' The read crosses the end of the ring. With a buffer of N samples,
                            ' the tail at N - 3 and n = 5, three samples come from the end and two
                            ' from the start, leaving the tail at 2.
                            If (_TailIndex + n) > DEFAULT_DATA_BUFFER_SIZE Then
                                firstPart = DEFAULT_DATA_BUFFER_SIZE - _TailIndex
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, firstPart)
                                bufferOffset += firstPart
                                secondPart = n - firstPart
                                Array.Copy(_ChannelBuffer, 0, buffer, bufferOffset, secondPart)
                                bufferOffset += secondPart
                                _TailIndex = n - firstPart
                                ' Once the tail has wrapped, it is on the same pass as the head,
                                ' so the two wrap counts are made equal.
                                Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            ElseIf (_TailIndex + n) = DEFAULT_DATA_BUFFER_SIZE Then
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, n)
                                bufferOffset += n
                                ' The read ends exactly at the last slot, so the tail wraps to 0
                                ' and joins the head's pass.
                                _TailIndex = 0
                                Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            Else
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, n)
                                bufferOffset += n
                                _TailIndex += n
                                ' The tail was more than one cycle behind. It takes the head's cycle
                                ' when the head is past it, and the cycle before otherwise.
                                If _PreviousWrapCount + 1 < _CurrentWrapCount Then
                                    If _HeadIndex > _TailIndex Then
                                        _PreviousWrapCount = _CurrentWrapCount
                                    Else
                                        _PreviousWrapCount = _CurrentWrapCount - 1
                                    End If
                                End If
                            End If
                            s -= n
                            n = 0
                        End SyncLock
                    End If

                End While

                ' Converts the per-channel tail into a position in the device's interleaved
                ' stream: tail 50 with four channels enabled gives 200.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                Return size
            Catch ex As Exception
                Return -1  'this error means that a temp buffer must be created large enough to
                '           read all requested data, should not happen though!!!
            End Try
        End Function
        ''' <summary>
        ''' Returns how many unread samples lie between tail and head. On the same pass it is head
        ''' minus tail (head 100, tail 40 gives 60). When the tail is one pass behind, it is N minus
        ''' the gap (tail 100, head 30 gives N - 70), or the whole buffer N if the head has reached
        ''' or passed the tail. If the tail is more than one pass behind, it returns N as well.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Dim tailWrapCount As Integer = _PreviousWrapCount
            'Data can be in only two states.
            'The first is when Head and Tail are both
            'in the same cycle of the MCL, so we
            'will just subtract Tail from Head to
            'see how much we have gotten so far.
            If tailWrapCount = _CurrentWrapCount Then
                Return _HeadIndex - _TailIndex
            End If
            'The second possibility is that Head and 
            'Tail are not in the same wrap cycle.
            'If Tail is in a previous wrap cycle than the one
            'before Head's, something bad happened.
            If tailWrapCount < (_CurrentWrapCount - 1) Then
                ' A whole buffer is reported, which caps how much one pass of GetData copies.
                Return DEFAULT_DATA_BUFFER_SIZE

            End If
            If tailWrapCount < _CurrentWrapCount Then
                If _HeadIndex >= _TailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                Else
                    Return DEFAULT_DATA_BUFFER_SIZE - (_TailIndex - _HeadIndex)
                End If
            End If
            ' Reached when the tail's wrap count is ahead of the head's; GetData treats the
            ' negative result as "poll again".
            Return -1
        End Function
        ''' <summary>
        ''' Picks the list entry whose Maximum is closest to the request and breaks ties on the
        ''' closer Minimum, keeping the earliest entry on a full tie because the comparisons are
        ''' strict. For ±3 V, the _PGHFlag table gives differences 7, 2, 0.5 and 1.75, so ±2.5 V is
        ''' chosen with _GainIndex 2. The other table gives 7, 2, 2.9 and 2.99, so ±1 V is chosen at
        ''' index 1. The parameter hides the field of the same name.
        ''' </summary>
        Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim i As Integer = 0
            _GainIndex = 0
            Dim tr As Range(Of Double) = _InputRangeList(0)
            Dim maxratio As Double = Math.Abs(tr.Maximum - _DesiredInputRange.Maximum)
            Dim minratio As Double = Math.Abs(tr.Minimum - _DesiredInputRange.Minimum)
            For Each r As Range(Of Double) In _InputRangeList
                If maxratio > Math.Abs(r.Maximum - _DesiredInputRange.Maximum) Then
                    tr = r
                    _GainIndex = i
                    maxratio = Math.Abs(tr.Maximum - _DesiredInputRange.Maximum)
                    minratio = Math.Abs(tr.Minimum - _DesiredInputRange.Minimum)
                ElseIf maxratio = Math.Abs(r.Maximum - _DesiredInputRange.Maximum) Then
                    If minratio > Math.Abs(r.Minimum - _DesiredInputRange.Minimum) Then
                        tr = r
                        _GainIndex = i
                        maxratio = Math.Abs(tr.Maximum - _DesiredInputRange.Maximum)
                        minratio = Math.Abs(tr.Minimum - _DesiredInputRange.Minimum)
                    End If
                End If
                i += 1
            Next
            Return tr
        End Function
        ''' <summary>
        ''' Searches divider 0 (mjdiv) over a range of values below 256. For each value it rounds
        ''' divider 1 (ddiv) to the value that best fits base / rate / (mjdiv + 1) - (channels +
        ''' storage), clamped to 0..32767, and keeps the pair whose achieved rate base / ((channels
        ''' + storage + ddiv) × (mjdiv + 1)) is closest to the request. It returns 0 on success and
        ''' -1 on a bad input or an exception.
        ''' </summary>
        Private Function DeriveClockDividers(ByVal desiredRate As Double) As Integer
            Try
                ' A rate of 0 gets past this check, but the division then gives infinity, CInt
                ' throws OverflowException, and the catch returns -1 without touching the
                ' dividers.
                If (desiredRate < 0) Or (_Device.ChannelsEnabled < 1) Then Return -1
                Dim cdiv As Integer
                Dim ddiv As Integer
                Dim bcdiv As Integer
                Dim maxdiv As Double
                Dim mjdiv As Integer
                Dim fdiv As Double
                Dim fdiv2 As Double
                Dim fdivtemp0 As Double
                Dim fdivtemp1 As Double
                Dim fdivtemp2 As Double
                Dim maxdivtemp As Double
                cdiv = 0
                ddiv = 0
                bcdiv = 0
                maxdiv = 0
                mjdiv = 0
                fdiv = 0
                fdiv2 = 0
                fdivtemp0 = _Device._BaseClockFrequency
                fdivtemp1 = 0
                fdivtemp2 = 0
                maxdivtemp = 0
                'The ratio divided by the number of channels, - 1 for the actual divider. ddiv is zero at this point.
                fdivtemp1 = _Device._BaseClockFrequency / desiredRate / (_Device.ChannelsEnabled + _Device._StorageEnabled + ddiv) - 1
                'PGH or below 13 in mjdiv: search from 0, otherwise from 13
                If _PGHFlag Or fdivtemp1 < 13 Then
                    mjdiv = 0
                    Do While mjdiv < 256
                        ' Math.Round rounds halves to even, so 58.5 becomes 58.
                        ddiv = CInt(Math.Round(_Device._BaseClockFrequency / desiredRate / (mjdiv + 1) - (_Device.ChannelsEnabled + _Device._StorageEnabled)))
                        If ddiv > 32767 Then
                            ddiv = 32767
                        ElseIf ddiv < 0 Then
                            ddiv = 0
                        End If
                        maxdiv = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + ddiv) * (mjdiv + 1)))
                        fdivtemp2 = Math.Abs(maxdiv - desiredRate)
                        ' fdivtemp0 starts at the base clock frequency, so the first candidate
                        ' nearly always wins; later candidates must be strictly closer, so on a
                        ' tie the smaller mjdiv is kept.
                        If fdivtemp2 < fdivtemp0 Then
                            fdivtemp0 = fdivtemp2
                            bcdiv = ddiv
                            cdiv = mjdiv
                        End If
                        If fdivtemp0 = 0 Then Exit Do
                        mjdiv += 1
                    Loop
                Else
                    mjdiv = 13
                    ' Continuing the example: mjdiv 13 gives ddiv 67 and about 1006 Hz, mjdiv 14
                    ' gives ddiv 63 and about 995 Hz, and mjdiv 19 gives ddiv 46 and exactly 1000
                    ' Hz, which ends the loop.
                    Do While mjdiv < 256
                        ddiv = CInt(Math.Round(_Device._BaseClockFrequency / desiredRate / (mjdiv + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                        If ddiv > 32767 Then ddiv = 32767
                        If ddiv < 0 Then ddiv = 0
                        maxdiv = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + ddiv) * (mjdiv + 1)))
                        'maxdiv is the achievable rate and fdivtemp2 its difference from the requested one
                        fdivtemp2 = Math.Abs(maxdiv - desiredRate)
                        If fdivtemp2 < fdivtemp0 Then
                            fdivtemp0 = fdivtemp2
                            bcdiv = ddiv
                            cdiv = mjdiv
                        End If
                        If fdivtemp0 = 0 Then Exit Do
                        mjdiv += 1
                    Loop
                End If
                ' The best pair is written to the device, so the change applies to every channel
                ' that reads these dividers.
                _Device._ClockDivider(0) = cdiv
                _Device._ClockDivider(1) = bcdiv

                ' The achieved rate, not the requested one, is stored in the device's _SampleRate.
                maxdiv = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + bcdiv) * (cdiv + 1)))
                If maxdiv > 0 Then
                    desiredRate = maxdiv
                    _Device._SampleRate = maxdiv
                Else
                    Return -1
                End If
                'divisors are good, whether computed or not
                Return 0


            Catch ex As Exception
                Return -1
            End Try

        End Function
    End Class

End Namespace
