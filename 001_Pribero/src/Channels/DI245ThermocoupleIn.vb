Imports Pribero.Devices
Namespace Channels
''' <summary>
''' Thermocouple input channel. Type selects the temperature range and gain index. Samples use the
''' same 1,000,000-point circular buffer scheme as the other channels.
''' </summary>
Public Class DI245ThermocoupleIn
    Implements IThermocouple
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
    Private _TCType As TCType = Nothing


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
        _InputRange.Minimum = -200
        _InputRange.Maximum = 1200
        _DataRange.Minimum = -8192
        _DataRange.Maximum = 8192
        _gainIndex = 0
        _TCType = TCType.J
        'setup the possible input ranges
        Dim _tCRange_J As New Range(Of Double)
        _tCRange_J.Maximum = 1200
        _tCRange_J.Minimum = -210
        ' The list order J, K, T, B, S, E, N is not gain-index order and has no R entry.
        ' GetInputRange works from the type alone and never reads this list.
        _inputRangeList.Add(_tCRange_J)

        Dim _tCRange_K As New Range(Of Double)
        _tCRange_K.Maximum = 1372
        _tCRange_K.Minimum = -200
        _inputRangeList.Add(_tCRange_K)


        Dim _tCRange_T As New Range(Of Double)
        _tCRange_T.Maximum = 400
        _tCRange_T.Minimum = -200
        _inputRangeList.Add(_tCRange_T)


        Dim _tCRange_B As New Range(Of Double)
        _tCRange_B.Maximum = 1820
        _tCRange_B.Minimum = 250
        _inputRangeList.Add(_tCRange_B)


        Dim _tCRange_S As New Range(Of Double)
        _tCRange_S.Maximum = 1768
        _tCRange_S.Minimum = -50
        _inputRangeList.Add(_tCRange_S)


        Dim _tCRange_E As New Range(Of Double)
        _tCRange_E.Maximum = 1000
        _tCRange_E.Minimum = -200
        _inputRangeList.Add(_tCRange_E)


        Dim _tCRange_N As New Range(Of Double)
        _tCRange_N.Maximum = 1300
        _tCRange_N.Minimum = -200
        _inputRangeList.Add(_tCRange_N)


        Me.Type = TCType.J
    End Sub


#Region "IThermocouple Members"

    Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property

    Public ReadOnly Property DataRange As Range(Of Double) Implements IThermocouple.DataRange
        Get
            Return _DataRange
        End Get
    End Property
#End Region


#Region "IInputChannel Members"

    Public Property Enabled As Boolean Implements IThermocouple.Enabled
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
        Get
            Return _Enabled
        End Get
    End Property

    Public ReadOnly Property Number As Integer Implements IThermocouple.Number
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
    ''' Counts enabled analog voltage and thermocouple channels, including this one when enabled.
    ''' Two channels with a derived rate of 500 give 500 / 20 = 12.5; one channel gets 500.
    ''' </summary>
    Public Property SampleRate As Double Implements IThermocouple.SampleRate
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

#Region "IThermocoupleChannel"
    Public Property Type As TCType Implements IThermocouple.Type
        Get
            Return _TCType
        End Get
        Set(ByVal value As TCType)
            ' _TCType is stored before the range lookup. An unsupported value therefore leaves the
            ' new type in place while GetInputRange throws NotSupportedException, and the range,
            ' slope and offset keep their old values.
            _TCType = value
            _InputRange = GetInputRange(value)
            'setup the unit conversion constants
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 32768
            ' Me.InputRange returns the _InputRange just set, so this must follow the range
            ' lookup.
            _offset = (Me.InputRange.Maximum + Me.InputRange.Minimum) / 2
        End Set
    End Property

#End Region

#Region "IInputChannel Members"

    Public ReadOnly Property Available As Integer Implements IIn.Available
        Get
            ' Uses the same lock object as GetData, so head, tail and wrap counts are read as one
            ' snapshot.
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
                            ' Worked example: tail 999,500 and copyNow 800 copy 500 points from
                            ' the end, then 300 from index 0; the tail ends at 300.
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
            ' _interleavedTailIndex is the tail times _channelsEnabled; for example, tail 1000
            ' with 4 channels gives 4000. The return is always size.
            Return firstPartCount
        Catch ex As Exception
            ' Points copied in earlier passes remain consumed.
            Return -1
        End Try
    End Function

#End Region


#Region "IInputChannel Members"


    Public Property InputRange As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Must run under the lock on _Device. In the same lap, returns head minus tail, at least 0.
    ''' Returns the whole buffer when the head is two or more laps ahead, or one lap ahead with head
    ''' ≥ tail. Otherwise returns 1,000,000 - (tail - head), and -1 for any other state.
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
    ''' Returns a new Range on each call and sets _gainIndex as a side effect: B 0, E 1, J 2, K 3, N
    ''' 4, R 5, S 6, T 7. R and S share -50 to 1768 but keep distinct gain indices.
    ''' </summary>
    Private Function GetInputRange(ByVal value As TCType) As Range(Of Double)
        Dim _tcRange As New Range(Of Double)
        Select Case value
            Case TCType.J
                _tcRange.Maximum = 1200
                _tcRange.Minimum = -210
                _gainIndex = 2
            Case TCType.K
                _tcRange.Maximum = 1372
                _tcRange.Minimum = -200
                _gainIndex = 3
            Case TCType.T
                _tcRange.Maximum = 400
                _tcRange.Minimum = -200
                _gainIndex = 7
            Case TCType.B
                _tcRange.Maximum = 1820
                _tcRange.Minimum = 250
                _gainIndex = 0
            Case TCType.R
                _tcRange.Maximum = 1768
                _tcRange.Minimum = -50
                _gainIndex = 5
            Case TCType.E
                _tcRange.Maximum = 1000
                _tcRange.Minimum = -200
                _gainIndex = 1
            Case TCType.N
                _tcRange.Maximum = 1300
                _tcRange.Minimum = -200
                _gainIndex = 4
            Case TCType.S
                _tcRange.Maximum = 1768
                _tcRange.Minimum = -50
                _gainIndex = 6
            Case Else
                ' Any type outside these eight throws, and the Type setter does not catch it.
                Throw New NotSupportedException()
        End Select
        Return _tcRange
    End Function

End Class
End Namespace
