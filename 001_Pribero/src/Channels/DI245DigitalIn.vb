Imports Pribero.Devices
Namespace Channels
''' <summary>
''' Digital input channel using the same 1,000,000-point circular buffer scheme as the analog
''' channel, with a single fixed range of 0 to 3.
''' </summary>
Public Class DI245DigitalIn
    Implements IDigital
    Implements IIn

    Private _Device As Pribero.Devices.IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As OversamplingMethod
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
        _Device = device
        _Enabled = False
        _Number = 0
        _OverSamplingFactor = 1

        ' Input and data ranges are both 0 to 3, and this is the only entry in the range list.
        _InputRange.Minimum = 0.0F
        _InputRange.Maximum = 3.0F
        _DataRange.Minimum = 0.0F
        _DataRange.Maximum = 3.0F
        _Available = 0
        _AcquisitionMethod = OversamplingMethod.LastPoint

        'setup the possible input ranges
        Dim _digitalRange As New Range(Of Double)
        _digitalRange.Maximum = 3
        _digitalRange.Minimum = 0
        _inputRangeList.Add(_digitalRange)
        'calibrate the object
        Me.InputRange = New Range(Of Double)
        Me.InputRange = _InputRange
    End Sub

#Region "IAnalogInputChannel Members"

    Public ReadOnly Property DataRange As Range(Of Double) Implements IDigital.DataRange
        Get
            Return _DataRange
        End Get
    End Property

#End Region

#Region "IInputChannel Members"

    Public Property Enabled As Boolean Implements IDigital.Enabled
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
        Get
            Return _Enabled
        End Get
    End Property

    Public ReadOnly Property Number As Integer Implements IDigital.Number
        Get
            Return _Number
        End Get
    End Property

    Public Property OversamplingFactor As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New System.NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            Throw New System.NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Only enabled analog voltage and thermocouple channels are counted, so this channel's own
    ''' Enabled flag does not affect the result. With none of those enabled, it reports 0. Example:
    ''' a derived rate of 2000 across 5 channels gives 2000 / 50 = 40.
    ''' </summary>
    Public Property SampleRate As Double Implements IDigital.SampleRate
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

#Region "IDigitalChannel members"
    ''' <summary>
    ''' Always Input; setting Direction throws NotImplementedException.
    ''' </summary>
    Public Property Direction As IODirection Implements IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(ByVal value As IODirection)
            'don't allow setting of direction for input channels
            Throw New NotImplementedException()
        End Set
    End Property
#End Region

#Region "IInputChannel members"

    Public ReadOnly Property Available As Integer Implements IIn.Available
        Get
            ' Uses the same lock object as GetData, so the counters are read together.
            SyncLock _Device
                _Available = Me.CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Waits until size points are copied, then returns size. Returns -1 after any exception, such
    ''' as a buffer that is too short or a T that Array.Copy cannot widen Int16 into.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
        Dim toCopy As Integer = size
        Dim copyNow As Integer = 0
        Dim currentAvailable As Integer = 0
        Dim bufferIndex As Integer = offset
        Dim firstPartCount As Integer
        Try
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
                            ' Worked example: tail 999,999 and copyNow 3 copy one point from the
                            ' end and two from the start, leaving the tail at 2.
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, firstPartCount)
                            bufferIndex = bufferIndex + firstPartCount
                            Dim secondCount As Integer = copyNow - firstPartCount
                            Array.Copy(_channelBuffer, 0, buffer, bufferIndex, secondCount)
                            bufferIndex = bufferIndex + secondCount
                            _tailIndex = copyNow - firstPartCount
                            ' The tail is now in the head's lap, so the wrap counts are made
                            ' equal.
                            Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                        ElseIf _tailIndex + copyNow = DEFAULT_DATA_BUFFER_SIZE Then
                            'just my luck, meet the boundary of the circular area on the nose, advance wrap to 0 and save the count
                            Array.Copy(_channelBuffer, _tailIndex, buffer, bufferIndex, copyNow)
                            bufferIndex = bufferIndex + copyNow
                            ' 1,000,000 is past the last index, so the tail restarts at 0.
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
            ' _interleavedTailIndex is the tail times _channelsEnabled; for example, tail 200 with
            ' 2 channels gives 400. The return is always size.
            Return firstPartCount
        Catch ex As Exception
            ' Points copied in earlier passes remain consumed.
            Return -1
        End Try
    End Function
#End Region

#Region "DigitalInputChannel"

    Public Property InputRange As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
        End Set
    End Property


    ''' <summary>
    ''' Builds a new list on each call, so callers cannot change the channel's choices through it.
    ''' The Range inside is the channel's own object.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Dim _nonReadOnlyList As New List(Of Range(Of Double))
            _nonReadOnlyList.Add(_InputRange)
            Return _nonReadOnlyList
        End Get
    End Property

#End Region


    Private Sub New()
    End Sub

    ''' <summary>
    ''' Must run under the lock on _Device. Returns head minus tail (at least 0) in the same lap.
    ''' Returns 1,000,000 when the head is two or more laps ahead, or one lap ahead with head ≥
    ''' tail; otherwise 1,000,000 - (tail - head). Returns -1 for any other state or an exception.
    ''' Example: one lap ahead, tail 10 and head 4 gives 999,994.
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


End Class

End Namespace
