' Models one analog voltage input of a DI718 device. It holds a fixed ±5 V range with its
' volts-per-count slope, per-channel settings, and a per-channel circular buffer of raw 16-bit
' samples. After construction this class never advances the head index or the current wrap count.
' GetData only moves the tail index and the previous wrap count as it reads.
' CalculateAvailablePoints compares those two pairs to size the unread span, and both the check
' and the copy run under a lock on the device object. The sample rate is not kept here: it is
' computed from, or written into, the device's two clock dividers.
Namespace Channels
Public Class DI718AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn
    Dim _Device As Pribero.Devices.DI718
    Dim _Enabled As Boolean
    Dim _AcquisitionMethod As OversamplingMethod
    Dim _OverSamplingFactor As Double
    Dim _InputRange As Range(Of Double)
    Dim _DataRange As Range(Of Double)
    Dim _DesiredInputRange As Range(Of Double)
    Dim _Slope As Double
    Dim _Offset As Double
    ''' <summary>
    ''' Raw samples for this channel alone. _HeadIndex, _TailIndex and the two wrap counts below
    ''' mark which part of it is still unread.
    ''' </summary>
    Friend _ChannelBuffer() As Int16
    Friend _ChannelNumber As Integer
    Friend _HeadIndex As Integer = 0
    Friend _TailIndex As Integer = 0
    ''' <summary>
    ''' CalculateAvailablePoints takes _CurrentWrapCount minus _PreviousWrapCount as the number of
    ''' laps the head is ahead of the tail. At 0, the unread points are head minus tail. At 1, the
    ''' head has passed the buffer end once. At more than 1, the whole buffer counts as unread.
    ''' </summary>
    Friend _CurrentWrapCount As Integer = 0
    Friend _PreviousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Dim _InputRangeList As List(Of Range(Of Double))
    Friend _GainIndex As Integer
    Public Sub New(ByVal device As Pribero.Devices.IDevice)
        Dim loRange As Range(Of Double)
        _Device = device
        _Enabled = False
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _InputConfiguration = Pribero.Channels.InputConfiguration.SingleEnded
        _OverSamplingFactor = 1
        _InputRange = New Range(Of Double)
        _InputRange.Maximum = 5
        _InputRange.Minimum = -5
        _DataRange = New Range(Of Double)
        _DataRange.Maximum = 8192
        _DataRange.Minimum = -8192
        _DesiredInputRange = New Range(Of Double)
        _DesiredInputRange.Maximum = 5
        _DesiredInputRange.Minimum = -5
        _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
        _Offset = 0
        ' Indices run from 0 to DEFAULT_DATA_BUFFER_SIZE - 1, which is why GetData treats tail
        ' plus count equal to the size as landing exactly on the end.
        ReDim _ChannelBuffer(DEFAULT_DATA_BUFFER_SIZE - 1)
        _HeadIndex = 0
        _TailIndex = 0
        _CurrentWrapCount = 0
        _PreviousWrapCount = 0
        _Available = 0
        _GainIndex = 0
        ' This starting value is overwritten from the device dividers each time the SampleRate
        ' getter runs.
        _sampleRate = 100
        _ChannelCounter = 0

        _InputRangeList = New List(Of Range(Of Double))
        loRange = New Range(Of Double)
        loRange.Maximum = 5
        loRange.Minimum = -5
        ' ±5 V is the one range of the DI-718.
        _InputRangeList.Add(loRange)
        _GainCal = 32768
        _OffsetCal = 0
        _ChannelNumber = 0
    End Sub
    ''' <summary>
    ''' With the only listed range of ±5 V, the slope is 10 / 16384 ≈ 0.00061 V per count, which
    ''' matches the ±8192 count DataRange.
    ''' </summary>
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
        Set(ByVal value As Range(Of Double))
            'This value looks at what is requested and asks GetInputRange to return the next 
            'closest value for input range.
            _InputRange = GetInputRange(value)
            'Calculate the slope (the volts per count) of the resultant new range
            'so this can be used in the get data command to scale the return data
            _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0
        End Set
    End Property
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Pribero.Channels.Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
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
        Set(ByVal value As Boolean)
            _Enabled = value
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
        Set(ByVal value As Double)
            _OverSamplingFactor = value
        End Set
    End Property
    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            _AcquisitionMethod = OversamplingMethod.LastPoint
        End Set
    End Property
    Private _InputConfiguration As InputConfiguration
    Public Property InputConfiguration() As Pribero.Channels.InputConfiguration
        Get
            Return _InputConfiguration
        End Get
        Set(ByVal value As Pribero.Channels.InputConfiguration)
            _InputConfiguration = value
        End Set
    End Property
    Friend _sampleRate As Double = 0
    Public Property SampleRate() As Double Implements IAnalogVoltage.SampleRate
        'Samplerate for the individual channel is the sampling rate divided by the number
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
    Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
        Get
            'determine the points available.
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property
    'GetData() is called by the external user to get data from the DataQueue.
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        ' Copies exactly size points into buffer starting at offset. Each pass takes as many
        ' points as are available, up to what is still needed. When none are available, the loop
        ' re-polls with no pause until more arrive. It returns size when done and -1 on any
        ' exception, such as buffer being too short for offset + size; points copied before the
        ' exception have already advanced the tail.
        Dim remaining As Integer = size
        Dim region1 As Integer = 0
        Dim availablePoints As Integer = 0
        Dim localOffset As Integer = offset
        Dim firstPortion As Integer
        Try
            While remaining > 0
                SyncLock _Device
                    ' The count is taken under the device lock, then the lock is released and
                    ' taken again for the copy, so the copy works from this earlier snapshot.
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
                            ' The span crosses the buffer end. With a 1000-point buffer, tail 950
                            ' and region1 100, the first copy takes indices 950-999 (50 points)
                            ' and the second takes 0-49, leaving the tail at 50. The reader has
                            ' now wrapped, so its lap count is set to the writer's.
                            firstPortion = (DEFAULT_DATA_BUFFER_SIZE - _TailIndex)
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, firstPortion)
                            localOffset = localOffset + firstPortion
                            Dim secondportion As Integer = region1 - firstPortion

                            Array.Copy(_ChannelBuffer, 0, buffer, localOffset, secondportion)
                            localOffset = localOffset + secondportion
                            _TailIndex = region1 - firstPortion
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        ElseIf (_TailIndex + region1 = DEFAULT_DATA_BUFFER_SIZE) Then
                            ' The span ends on the last index, so the tail returns to 0 and the
                            ' reader's lap count catches up to the writer's.
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, region1)
                            localOffset = localOffset + region1
                            _TailIndex = 0
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        Else
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, localOffset, region1)
                            localOffset = localOffset + region1
                            _TailIndex = _TailIndex + region1
                            ' If the writer was two or more laps ahead, the reader's lap count is
                            ' reset. It becomes the current lap when the head is still beyond the
                            ' new tail, and one lap behind otherwise. This keeps the next
                            ' availability check at most one lap apart.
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
            ' The requested size is returned, since leaving the loop means all of it was copied.
            firstPortion = size
            Return firstPortion
        Catch ex As Exception
            Return -1
        End Try

    End Function
    Private Function CalculateAvailablePoints() As Integer
        ' The lap count is read once so that every comparison below uses the same value. On the
        ' same lap, the result is head minus tail, e.g. 300 - 100 = 200. One lap ahead, the result
        ' is the full size when the head has reached the tail, else size minus the gap: with a
        ' 1000-point buffer, tail 900 and head 100, that is 1000 - 800 = 200 (indices 900-999 and
        ' 0-99). A reader lap count above the writer's gives -1, which GetData treats as nothing
        ' available.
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
    Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
        Dim _InputRange As Range(Of Double)
        ' Index 0 is the only range in the list. The parameter shadows the field of the same name
        ' and is not read.
        _GainIndex = 0
        'Gains of the DI718V can be set so the input range is +/-5V. 
        _InputRange = _InputRangeList(0)
        Return _InputRange
    End Function

    'Note: this function has been left intact from the VB6 version. 
    'Though it hasn't been tested, it is believed to work without issue.
    Private Function DeriveClockDividers(ByVal desiredRate As Double) As Integer
        ' For each candidate channel divider (the loop counter), computes the scan divider that
        ' best hits desiredRate and keeps the pair with the smallest rate error. That pair is
        ' written to _ClockDivider(0) and (1), and the rate it yields goes to the device's
        ' _SampleRate. Returns 0 on success, and -1 for a negative rate, no enabled channels, a
        ' non-positive result or any exception. A rate of 0 makes the quotient infinite, the
        ' Integer conversion overflows, and the catch returns -1.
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
            If (desiredRate < 0 Or _Device.ChannelsEnabled < 1) Then
                Return -1
            End If
            Dim ch_counter As Integer = 0

            'Sets the default values for the channel divider.  (Default value: An individual divider per channel)
            chDiv_i = 0 ' channel divider
            temp = 0
            tempError = 0
            ' temp4 holds the best error found so far. Starting it at the base frequency lets the
            ' first candidate with a smaller error be taken.
            temp4 = _Device._BaseClockFrequency
            tempClosest = 0
            scDiv_i = 0 ' scan divider
            channelDivider_high = 0
            longError = 0
            actualRate = 0

            '      Calculates the upper bound of the channel divider
            '      if the resulting channelDivider is greater than the maximum allowed
            '      increase the start value of the channelDivider
            temp = (_Device._BaseClockFrequency / desiredRate / (_Device.ChannelsEnabled + _Device._StorageEnabled + chDiv_i)) - 1
            If (temp < 13) Then
                For ch_counter = 0 To 255
                    ' Solves base / ((channels + storage + scan divider) * (counter + 1)) =
                    ' desiredRate for the scan divider, rounds it and clamps it to 0..32767.
                    chDiv_i = Math.Round(Math.Round(_Device._BaseClockFrequency / desiredRate / (ch_counter + 1) - (_Device.ChannelsEnabled + _Device._StorageEnabled)))
                    If (chDiv_i > 32767) Then
                        chDiv_i = 32767
                    ElseIf (chDiv_i < 0) Then
                        chDiv_i = 0
                    End If
                    actualRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + chDiv_i) * (ch_counter + 1))
                    longError = Math.Abs(actualRate - desiredRate)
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
                ' Continuing the example, counter 13 gives scan divider 891 and 12,500,000 / (893
                ' * 14) ≈ 999.84 Hz. Counter 19 gives 625 - 2 = 623 and exactly 1000 Hz, so the
                ' loop stops with dividers 19 and 623.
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
                        Exit For
                    End If
                Next
            End If
            _Device._ClockDivider(0) = channelDivider_high
            _Device._ClockDivider(1) = scDiv_i
            ' The rate is recomputed from the chosen pair with the same formula the SampleRate
            ' getter uses.
            actualRate = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + scDiv_i) * (channelDivider_high + 1)))

            If (actualRate > 0) Then
                desiredRate = actualRate
                _Device._SampleRate = actualRate
            Else
                Return -1
            End If


            Return 0
        Catch ex As Exception

            Return -1
        End Try

    End Function
    Private _ChannelCounter As Double

    Private _PGHFlag As Boolean
    Private _GainCal As Integer
    Private _OffsetCal As Integer
    Friend _CalConstant0 As Int32 = 32768
    Friend _CalConstant1 As Int32 = 32768
    Friend _CalConstant2 As Int32 = 32768
    Friend _CalConstant3 As Int32 = 32768
    Friend _CalConstant4 As Int32 = 32768
    Friend _CalConstant5 As Int32 = 32768
    Friend _CalConstant6 As Int32 = 32768
    Friend _CalConstant7 As Int32 = 32768
End Class
End Namespace
