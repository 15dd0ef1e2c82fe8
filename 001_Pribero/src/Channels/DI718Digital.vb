' Models a DI718 digital input channel that is read through the same path as an analog one. Its
' input and data ranges are fixed at 0 to 3 with a slope of 1, and it uses a per-channel circular
' buffer tracked by head, tail and wrap counts. GetData copies out of that buffer under a lock on
' the device object, and CalculateAvailablePoints sizes the unread span. Only the tail index and
' previous wrap count change in this class. The sample rate comes from, or is written to, the
' device's clock dividers, and the InputRange and Direction setters store nothing.
Namespace Channels
Public Class DI718Digital
    Implements IDigital
    Implements IIn
    Dim _Device As Pribero.Devices.DI718
    Dim _Enabled As Boolean
    Dim _AcquisitionMethod As OversamplingMethod
    Dim _OverSamplingFactor As Double
    Dim _InputRange As Range(Of Double)
    Dim _inputRangeList As New List(Of Range(Of Double))
    Dim _DataRange As Range(Of Double)
    Dim _DesiredInputRange As Range(Of Double)
    Dim _Slope As Double
    Dim _Offset As Double
    ''' <summary>
    ''' Raw samples for this channel alone. The head, tail and wrap-count fields below mark the
    ''' unread part, as CalculateAvailablePoints reads them.
    ''' </summary>
    Friend _ChannelBuffer() As Int16
    Friend _ChannelNumber As Integer
    Friend _HeadIndex As Integer = 0
    Friend _TailIndex As Integer = 0
    Friend _CurrentWrapCount As Integer = 0
    Friend _PreviousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Public Sub New(ByVal device As Pribero.Devices.IDevice)
        _Device = device
        _Enabled = False
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _InputRange = New Range(Of Double)
        _InputRange.Maximum = 3
        _InputRange.Minimum = 0
        _inputRangeList = New List(Of Range(Of Double))
        ' The property getter hands over the same Range object as _InputRange, so the list holds
        ' one entry, 0 to 3.
        _inputRangeList.Add(InputRange)
        _DataRange = New Range(Of Double)
        _DataRange.Maximum = 3
        _DataRange.Minimum = 0
        ' A slope of 1 and offset 0 leave values as stored.
        _Slope = 1
        _Offset = 0
        ReDim _ChannelBuffer(DEFAULT_DATA_BUFFER_SIZE - 1)
        _HeadIndex = 0
        _TailIndex = 0
        _CurrentWrapCount = 0
        _PreviousWrapCount = 0
        _Available = 0

    End Sub
    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _DataRange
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
    Public Property InputRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            'Not used and should not be set.
        End Set
    End Property
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Pribero.Channels.Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property
    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _ChannelNumber
        End Get
    End Property
    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            _OverSamplingFactor = value
        End Set
    End Property
    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            _AcquisitionMethod = OversamplingMethod.LastPoint
        End Set
    End Property
    Friend _sampleRate As Double = 0
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        'SampleRate for the individual channel is the Sampling rate divided by the number
        'of channels. The actual DI-718-U SampleRate is the internal clock frequency is 12.5 MHz.
        Get
            'Determine SampleRate from the dividers
            _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
            Return _sampleRate
        End Get
        Set(ByVal value As Double)
            'Set the _sampleRate by setting the clock dividers
            DeriveClockDividers(value)

        End Set
    End Property
    Public Property Direction() As Pribero.Channels.IODirection Implements IDigital.Direction
        Get
            ' Returning Nothing gives the enum's default value.
            Return Nothing
        End Get
        Set(ByVal value As Pribero.Channels.IODirection)
            'Does nothing
        End Set
    End Property
    Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
        Get
            'determine the points available.
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property
    'GetData() is called by the external user to get data from the DataQueue.
    'A critical section lock is placed around the device object to prevent a race condition
    'with the ReadThread.
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        ' Copies exactly size points into buffer from offset, re-polling with no pause until
        ' enough have arrived. Each pass takes the lesser of what is available and what is still
        ' needed. It returns size when done, or -1 on any exception, by which point earlier passes
        ' may already have moved the tail.
        Dim remaining As Integer = size
        Dim region1 As Integer = 0
        Dim availablePoints As Integer = 0
        Dim localOffset As Integer = offset
        Dim firstPortion As Integer
        Try
            While remaining > 0
                SyncLock _Device
                    ' The count is read under the device lock, then the lock is released and taken
                    ' again for the copy, so the copy uses this snapshot.
                    availablePoints = CalculateAvailablePoints()
                End SyncLock
                If (availablePoints > 0) Then
                    SyncLock _Device 'Shared Lock to prevent SBS
                        If (availablePoints > remaining) Then
                            region1 = remaining
                        Else : region1 = availablePoints
                        End If
                        ' get all the samples in region 1.
                        ' Two steps are required. 
                        If (_TailIndex + region1 > DEFAULT_DATA_BUFFER_SIZE) Then
                            ' The span crosses the buffer end. With a 500-point buffer, tail 480
                            ' and region1 40, indices 480-499 are copied first and then 0-19, and
                            ' the tail becomes 20. The reader's lap count then matches the
                            ' writer's.
                            firstPortion = (DEFAULT_DATA_BUFFER_SIZE - _TailIndex)
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, firstPortion)
                            localOffset = localOffset + firstPortion
                            Dim secondportion As Integer = region1 - firstPortion

                            Array.Copy(_ChannelBuffer, 0, buffer, localOffset, secondportion)
                            localOffset = localOffset + secondportion
                            _TailIndex = region1 - firstPortion
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        ElseIf (_TailIndex + region1 = DEFAULT_DATA_BUFFER_SIZE) Then
                            ' The span ends exactly on the last index, so the tail goes back to 0
                            ' and the lap counts are equalised.
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, region1)
                            localOffset = localOffset + region1
                            _TailIndex = 0
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        Else
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, region1)
                            localOffset = localOffset + region1
                            _TailIndex = _TailIndex + region1
                            ' When the writer was two or more laps ahead, the reader's lap count
                            ' is reset. It becomes the current lap if the head is still beyond the
                            ' new tail, and one behind otherwise.
                            If (_PreviousWrapCount + 1 < _CurrentWrapCount) Then
                                If (_HeadIndex > _TailIndex) Then
                                    _PreviousWrapCount = _CurrentWrapCount
                                Else : _PreviousWrapCount = _CurrentWrapCount - 1
                                End If
                            End If
                        End If
                        'decrement how much is remaining. If more is available, then another pass through the loop is made
                        remaining = remaining - region1
                        region1 = 0
                    End SyncLock
                End If
            End While
            'Free up room in the device send buffer.
            _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
            ' Leaving the loop means all size points were copied, so size is returned.
            firstPortion = size
            Return firstPortion
        Catch ex As Exception
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Tries channel dividers (the loop counter) and, for each, the rounded scan divider that best
    ''' fits desiredRate, keeping the pair with the smallest rate error and writing it to
    ''' _ClockDivider(0) and (1). Returns -1 for a negative rate, no enabled channels or any
    ''' exception, including the overflow a rate of 0 causes in the Integer conversion. It does not
    ''' update the device's _SampleRate.
    ''' </summary>
    Private Function DeriveClockDividers(ByVal desiredRate As Double) As Integer
        Dim channelDivider_high As Integer
        Dim temp As Double
        Dim temp4 As Double
        Dim tempError As Double
        Dim tempClosest As Double
        Dim actualRate As Double
        Dim chDiv_i As Integer
        Dim scDiv_i As Integer
        Dim longError As Double
        Try
            If (desiredRate < 0 Or _Device._channelsEnabled < 1) Then
                Return -1
            End If
            Dim ch_counter As Integer = 0

            'Sets the default values for the channel divider.  (Default value: An individual divider per channel)
            chDiv_i = 0 ' channel divider
            temp = 0
            tempError = 0
            temp4 = _Device._BaseClockFrequency
            tempClosest = 0
            scDiv_i = 0 ' scan divider
            channelDivider_high = 0
            longError = 0
            actualRate = 0

            '      Calculates the upper bound of the channel divider
            '      if the resulting channelDivider is greater than the maximum allowed
            '      increase the start value of the channelDivider
            temp = (_Device._BaseClockFrequency / desiredRate / (_Device._channelsEnabled + _Device._StorageEnabled + chDiv_i)) - 1
            ' When the device's _PGHFlag is set, or the zero-scan-divider estimate is below 13,
            ' counters from 0 are tried; otherwise the search starts at 13. For example, a
            ' 12,500,000 Hz base, 500 Hz, 1 channel and no storage estimate 24,999, so the search
            ' starts at 13.
            If ((_Device._PGHFlag) Or (temp < 13)) Then
                For ch_counter = 0 To 255
                    ' Solves base / ((channels + storage + scan divider) * (counter + 1)) =
                    ' desiredRate for the scan divider, then rounds and clamps it to 0..32767.
                    chDiv_i = Math.Round(Math.Round(_Device._BaseClockFrequency / desiredRate / (ch_counter + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                    If (chDiv_i > 32767) Then
                        chDiv_i = 32767
                    ElseIf (chDiv_i < 0) Then
                        chDiv_i = 0
                    End If
                    actualRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + chDiv_i) * (ch_counter + 1))
                    longError = Math.Abs(actualRate - desiredRate)
                    ' In the example, counter 13 gives 1785 and 12,500,000 / (1786 * 14) ≈ 499.92
                    ' Hz, which becomes the best so far. Counter 19 later gives 1249 and exactly
                    ' 500 Hz.
                    If (longError < temp4) Then
                        temp4 = longError
                        scDiv_i = chDiv_i
                        channelDivider_high = ch_counter
                    End If
                    If (temp4 = 0) Then
                        Exit For
                    End If
                Next
            Else
                For ch_counter = 13 To 255
                    chDiv_i = Math.Round(Math.Round(_Device._BaseClockFrequency / desiredRate / (ch_counter + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                    If (chDiv_i > 32767) Then
                        chDiv_i = 32767
                    ElseIf (chDiv_i < 0) Then
                        chDiv_i = 0
                    End If
                    actualRate = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + chDiv_i) * (ch_counter + 1)))
                    longError = Math.Abs(actualRate - desiredRate)
                    If (longError < temp4) Then
                        temp4 = longError
                        scDiv_i = chDiv_i
                        channelDivider_high = ch_counter
                    End If
                    If (temp4 = 0) Then
                        ' An exact match cannot be beaten, so the search stops, here with dividers
                        ' 19 and 1249.
                        Exit For
                    End If
                Next
            End If
            _Device._ClockDivider(0) = channelDivider_high
            _Device._ClockDivider(1) = scDiv_i
            ' 0 is returned once the pair is written, with no check of the rate it produces.
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function
    Private Function CalculateAvailablePoints() As Integer
        ' The reader's lap count is read once so every comparison uses the same value. On the same
        ' lap, the result is head minus tail. Two or more laps behind, the result is the whole
        ' buffer. One lap behind, it is the whole buffer if the head has reached the tail, else
        ' the size minus the gap: with a 500-point buffer, tail 450 and head 30, that is 500 - 420
        ' = 80 points (450-499 and 0-29). A reader ahead of the writer yields -1.
        Dim prevWrapCnt As Integer = _PreviousWrapCount

        If (prevWrapCnt = _CurrentWrapCount) Then
            Return (_HeadIndex - _TailIndex)
        ElseIf (prevWrapCnt < _CurrentWrapCount - 1) Then
            Return (DEFAULT_DATA_BUFFER_SIZE)
        ElseIf (prevWrapCnt < _CurrentWrapCount) Then
            If (_HeadIndex >= _TailIndex) Then
                Return (DEFAULT_DATA_BUFFER_SIZE)
            Else
                Return (DEFAULT_DATA_BUFFER_SIZE - (_TailIndex - _HeadIndex))
            End If
        Else
            Return -1
        End If
    End Function
End Class
End Namespace
