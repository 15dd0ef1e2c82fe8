Imports Pribero.Devices
Namespace Channels
''' <summary>
''' Analog voltage input channel. Samples are Int16 values in a circular buffer of 1,000,000 points.
''' GetData is the only code here that moves _tailIndex and _previousWrapCount; after the
''' constructor, _headIndex and _currentWrapCount are only read.
''' </summary>
Public Class DI245AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn

    Private _Device As Pribero.Devices.IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As Pribero.Channels.OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    Friend _slope As Double
    Friend _offset As Double
    Friend _channelBuffer() As Int16
    Friend _channelQueue As Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' When both wrap counts are equal, the head and tail are in the same lap. A current count one
    ''' higher means the head has wrapped once past the tail's lap.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Friend _inputRangeList As List(Of Range(Of Double))
    Friend _gainIndex As Integer

    Public Sub New(ByVal device As Pribero.Devices.IDevice)
        _inputRangeList = New List(Of Range(Of Double))
        _channelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}
        _headIndex = 0
        _tailIndex = 0
        _Available = 0
        _Device = device
        _Enabled = False
        _Number = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1
        _InputRange.Minimum = -50
        _InputRange.Maximum = 50
        _DataRange.Minimum = -8192
        _DataRange.Maximum = 8192
        _gainIndex = 0

        'setup the possible input ranges
        Dim range_50 As Range(Of Double) = New Range(Of Double)
        ' Keep this order. GetInputRange maps list positions 0 to 5 (±50 to ±1) to gain indices 8
        ' to 13, and positions 6 to 11 (±0.5 to ±0.01) to gain indices 0 to 5.
        range_50.Maximum = 50
        range_50.Minimum = -50
        _inputRangeList.Add(range_50)
        Dim range_25 As Range(Of Double) = New Range(Of Double)
        range_25.Maximum = 25
        range_25.Minimum = -25
        _inputRangeList.Add((range_25))
        Dim range_10 As Range(Of Double) = New Range(Of Double)
        range_10.Maximum = 10
        range_10.Minimum = -10
        _inputRangeList.Add(range_10)
        Dim range_5 As Range(Of Double) = New Range(Of Double)
        range_5.Maximum = 5
        range_5.Minimum = -5
        _inputRangeList.Add(range_5)
        Dim range_2_5 As Range(Of Double) = New Range(Of Double)
        range_2_5.Maximum = 2.5
        range_2_5.Minimum = -2.5
        _inputRangeList.Add(range_2_5)
        Dim range_1 As Range(Of Double) = New Range(Of Double)
        range_1.Maximum = 1
        range_1.Minimum = -1
        _inputRangeList.Add(range_1)
        Dim range_0_5 As Range(Of Double) = New Range(Of Double)
        range_0_5.Maximum = 0.5
        range_0_5.Minimum = -0.5
        _inputRangeList.Add(range_0_5)
        Dim range_0_25 As Range(Of Double) = New Range(Of Double)
        range_0_25.Maximum = 0.25
        range_0_25.Minimum = -0.25
        _inputRangeList.Add(range_0_25)
        Dim range_0_1 As Range(Of Double) = New Range(Of Double)
        range_0_1.Maximum = 0.1
        range_0_1.Minimum = -0.1
        _inputRangeList.Add(range_0_1)
        Dim range_0_05 As Range(Of Double) = New Range(Of Double)
        range_0_05.Maximum = 0.05
        range_0_05.Minimum = -0.05
        _inputRangeList.Add(range_0_05)
        Dim range_0_025 As Range(Of Double) = New Range(Of Double)
        range_0_025.Maximum = 0.025
        range_0_025.Minimum = -0.025
        _inputRangeList.Add(range_0_025)
        Dim range_0_01 As Range(Of Double) = New Range(Of Double)
        range_0_01.Maximum = 0.01
        range_0_01.Minimum = -0.01
        _inputRangeList.Add(range_0_01)

        Me.InputRange = New Range(Of Double)
        ' Assigning through the property runs GetInputRange, so _slope, _offset and _gainIndex are
        ' set here. ±50 gives gain index 8, slope 100 / 32768 ≈ 0.00305 and offset 0.
        Me.InputRange = range_50


    End Sub

#Region "IAnalogVoltage Members"

    Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
        Get
            Return _DataRange
        End Get
    End Property

#End Region

#Region "IInputChannel Members"

    Public Property Enabled As Boolean Implements IAnalogVoltage.Enabled
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
        Get
            Return _Enabled
        End Get
    End Property

    Public ReadOnly Property Number As Integer Implements IAnalogVoltage.Number
        Get
            Return _Number
        End Get
    End Property

    Public Property OversamplingFactor As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New System.NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New System.NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Counts enabled analog voltage and thermocouple channels on the whole device; digital
    ''' channels never count. _Device must be a DI245, or the CType casts throw.
    ''' </summary>
    Public Property SampleRate As Double Implements IAnalogVoltage.SampleRate
        Get
            'calculate the scan rate for all enabled inputs on this device
            'see page 26 of the dr-149 manual for a complete description of the scanlist
            Dim enabledChannelCount As Integer = 0
            For Each chan As IChannel In _Device.Channels
                If GetType(IAnalogVoltage).IsAssignableFrom(chan.GetType) Then
                    If chan.Enabled Then
                        enabledChannelCount += 1
                    End If
                ElseIf GetType(Pribero.Channels.IThermocouple).IsAssignableFrom(chan.GetType) Then
                    If chan.Enabled Then
                        enabledChannelCount += 1
                    End If
                End If
            Next
            'calculate the sample rate based on the number of channels enabled
            If enabledChannelCount > 1 Then
                Dim groupCount As Integer = 0
                Dim redundantChannelCount As Integer = 0
                Dim maxcount As Integer = 0
                Return CType(_Device, Pribero.Devices.DI245).DeriveSampleRate(CType(_Device, Pribero.Devices.DI245)._SampleRatePerChannel, enabledChannelCount, groupCount, redundantChannelCount, maxcount) / (10 * enabledChannelCount)
            ElseIf enabledChannelCount > 0 Then
                Dim groupCount As Integer = 0
                Dim redundantChannelCount As Integer = 0
                Dim maxcount As Integer = 0
                Return CType(_Device, Pribero.Devices.DI245).DeriveSampleRate(CType(_Device, Pribero.Devices.DI245)._SampleRatePerChannel, enabledChannelCount, groupCount, redundantChannelCount, maxcount)
            Else
                Return 0
            End If

        End Get
        Set(ByVal value As Double)
            'can't set the samplerate per channel so update the global data that the device uses
            CType(_Device, Pribero.Devices.DI245)._SampleRatePerChannel = value
        End Set
    End Property

#End Region

#Region "IInputChannel Members"

    Public ReadOnly Property Available As Integer Implements IIn.Available
        Get
            ' Locking _Device matches the locks in GetData, so head, tail and wrap counts are read
            ' as one snapshot against any writer holding the same lock.
            SyncLock _Device
                _Available = Me.CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Copies exactly size points into buffer starting at offset, waiting until enough arrive.
    ''' Array.Copy must be able to widen Int16 to T. If it cannot, or if buffer is too short, the
    ''' exception is caught and -1 is returned. A size of zero or less copies nothing and returns
    ''' size.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim toCopy As Integer = size
        Dim copyNow As Integer = 0
        Dim currentAvailable As Integer = 0
        Dim bufferIndex As Integer = offset
        Dim firstPartCount As Integer
        Try
            ' The loop exits only when size points have been copied or an exception is thrown.
            ' Negative or zero availability just polls again.
            While toCopy > 0
                'read number of points available at this moment
                SyncLock _Device
                    currentAvailable = Me.CalculateAvailablePoints()
                End SyncLock
                If currentAvailable < 0 Then
                    'error in the circular queue, poll again
                ElseIf currentAvailable = 0 Then
                    'no data yet, poll again
                Else
                    SyncLock _Device
                        'if we can copy all the data we need do it
                        If currentAvailable > toCopy Then
                            copyNow = toCopy
                        Else
                            copyNow = currentAvailable
                        End If
                        'see if there is some data wrap-around
                        If _tailIndex + copyNow > DEFAULT_DATA_BUFFER_SIZE Then
                            'must do a two part copy because we need to wrap around the circular Queue
                            firstPartCount = DEFAULT_DATA_BUFFER_SIZE - _tailIndex
                            ' Worked example: tail 999,990 and copyNow 25 copy 10 points from the
                            ' end, then 15 from index 0, leaving the tail at 15.
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, firstPartCount)
                            bufferIndex = bufferIndex + firstPartCount
                            Dim secondCount As Integer = copyNow - firstPartCount
                            Array.Copy(_channelBuffer, 0, buffer, bufferIndex, secondCount)
                            bufferIndex = bufferIndex + secondCount
                            _tailIndex = copyNow - firstPartCount
                            ' The tail has wrapped into the head's lap, so the wrap counts are
                            ' made equal.
                            Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        ElseIf _tailIndex + copyNow = DEFAULT_DATA_BUFFER_SIZE Then
                            'just my luck, meet the boundary of the circular area on the nose, advance wrap to 0 and save the count
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, copyNow)
                            bufferIndex = bufferIndex + copyNow
                            ' The tail is reset to 0 because 1,000,000 is one past the last valid
                            ' index.
                            _tailIndex = 0
                            Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        Else
                            'no wrap around to deal with, just do a single copy
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, copyNow)
                            bufferIndex = bufferIndex + copyNow
                            _tailIndex = _tailIndex + copyNow
                            'also account for situation when head index cycled past more than once, if so use high water mark info to advance the wrap counter
                            If _previousWrapCount + 1 < _currentWrapCount Then
                                'producer is a little ahead of the consummer, or head wrapped an additional time
                                If _headIndex > _tailIndex Then
                                    'head wrapped again but we are closer to the producer than head so the number of extra wraps are unrecoverable
                                    'just set to the current wrap count
                                    _previousWrapCount = _currentWrapCount
                                Else
                                    'head wrapped at least one more time but not to equal the producers wrap count so act like only 1 extra
                                    'wrap has occured.  This error should correct itself once the consumer wraps around.
                                    _previousWrapCount = _currentWrapCount - 1
                                End If
                            End If
                        End If

                        'keep track of how many points have been copied
                        toCopy = toCopy - copyNow
                        'reset the copy variable
                        copyNow = 0
                    End SyncLock
                End If
            End While

            'update the interleaved tailindex
            CType(_Device, DI245)._interleavedTailIndex = _tailIndex * CType(_Device, DI245)._channelsEnabled
            'return the requested amount of points read
            firstPartCount = size
            ' _interleavedTailIndex is this channel's tail times _channelsEnabled; for example,
            ' tail 500 with 3 channels gives 1500. The return value is always size.
            Return firstPartCount
        Catch ex As Exception
            ' Points copied in earlier passes stay consumed, because _tailIndex was already
            ' advanced.
            Return -1
        End Try
    End Function


#End Region

#Region "IInputChannel Members"


    ''' <summary>
    ''' Raw counts to volts through the slope and offset this channel computes at Start.
    ''' </summary>
    Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
        Return Helpers.ConvertToVolts(Of T, Y)(rawData, _slope, _offset)
    End Function

    Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get

            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            ' The request is snapped to a listed range before the constants are built. _offset
            ' reads the snapped range, so it must follow this line. Example ±10: slope 20 / 32768
            ' ≈ 0.00061, offset 0.
            _InputRange = GetInputRange(value)
            'setup the unit conversion constants
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 32768
            _offset = (Me.InputRange.Maximum + Me.InputRange.Minimum) / 2
        End Set
    End Property

    ''' <summary>
    ''' Returns the internal list itself, so changing it changes what GetInputRange can choose.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property

#End Region


    ''' <summary>
    ''' The caller must hold the lock on _Device. Same lap: head minus tail, floored at 0. Head two
    ''' or more laps ahead: the whole buffer. One lap ahead: 1,000,000 - (tail - head), or the whole
    ''' buffer when head ≥ tail; for example, tail 900,000 and head 100,000 give 200,000. Any other
    ''' state, including an exception, gives -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        Try
            'now read a snapshot of the producer index's
            If _previousWrapCount = _currentWrapCount Then
                'no wrap around between producer and consumer
                Dim avail As Integer = _headIndex - _tailIndex
                If avail < 0 Then
                    avail = 0
                End If
                Return avail
            ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                'current index slipped in a full loop, return entire sample buffer as avail
                Return DEFAULT_DATA_BUFFER_SIZE
            ElseIf _previousWrapCount < _currentWrapCount Then
                'current index slipped in as least one more time so see how much is avail
                'make sure currentHead is head-1 so that we don't incorrectly flag condition
                If _headIndex >= _tailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                End If
                Dim avail As Integer = DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex)
                If avail < 0 Then
                    avail = 0
                End If
                Return avail
            End If
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Picks the entry whose Maximum is nearest the desired Maximum, breaking ties by the nearer
    ''' Minimum. Comparisons are strict, so the earliest list entry wins a full tie. The choice can
    ''' be below the request: ±3 gives ±2.5 at position 4, gain index 12.
    ''' </summary>
    Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
        Dim _channelActualRange As Range(Of Double)

        ' Starts from position 0 (±50) with gain index 8, which is kept when no entry is nearer.
        _gainIndex = 8
        _channelActualRange = _inputRangeList.Item(0)
        'iterate the list and select the next range up from the one desired
        Dim diffMax As Double = Math.Abs(_channelActualRange.Maximum - _DesiredInputRange.Maximum)
        Dim diffMin As Double = Math.Abs(_channelActualRange.Minimum - _DesiredInputRange.Minimum)
        Dim currentRange As New Range(Of Double)
        For index As Integer = 0 To 5
            currentRange = _inputRangeList(index)
            If diffMax > Math.Abs(currentRange.Maximum - _DesiredInputRange.Maximum) Then
                _channelActualRange = currentRange
                _gainIndex = index + 8
                diffMax = Math.Abs(_channelActualRange.Maximum - _DesiredInputRange.Maximum)
                diffMin = Math.Abs(_channelActualRange.Minimum - _DesiredInputRange.Minimum)
            ElseIf diffMax = Math.Abs(currentRange.Maximum - _DesiredInputRange.Maximum) Then
                If diffMin > Math.Abs(currentRange.Minimum - _DesiredInputRange.Minimum) Then
                    _channelActualRange = currentRange
                    _gainIndex = index + 8
                    diffMax = Math.Abs(_channelActualRange.Maximum - _DesiredInputRange.Maximum)
                    diffMin = Math.Abs(_channelActualRange.Minimum - _DesiredInputRange.Minimum)
                End If
            End If
        Next
        For index As Integer = 6 To 11
            currentRange = _inputRangeList(index)
            If diffMax > Math.Abs(currentRange.Maximum - _DesiredInputRange.Maximum) Then
                _channelActualRange = currentRange
                _gainIndex = index - 6
                diffMax = Math.Abs(_channelActualRange.Maximum - _DesiredInputRange.Maximum)
                diffMin = Math.Abs(_channelActualRange.Minimum - _DesiredInputRange.Minimum)
            ElseIf diffMax = Math.Abs(currentRange.Maximum - _DesiredInputRange.Maximum) Then
                If diffMin > Math.Abs(currentRange.Minimum - _DesiredInputRange.Minimum) Then
                    _channelActualRange = currentRange
                    _gainIndex = index - 6
                    diffMax = Math.Abs(_channelActualRange.Maximum - _DesiredInputRange.Maximum)
                    diffMin = Math.Abs(_channelActualRange.Minimum - _DesiredInputRange.Minimum)
                End If
            End If
        Next
        Return _channelActualRange
    End Function


End Class

End Namespace
