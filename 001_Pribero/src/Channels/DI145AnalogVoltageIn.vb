' Buffers one analog voltage input of a DI145 device in a ring of Short samples and hands those
' samples to callers. This class only reads _headIndex and _currentWrapCount; they are Friend
' fields for the writing side to advance. GetData copies from _tailIndex forward, wraps at
' DEFAULT_DATA_BUFFER_SIZE and brings _previousWrapCount level with the writer's lap.
' CalculateAvailablePoints turns the two indices and the two lap counters into a count of unread
' samples. Both paths lock on the device object given to the constructor. The sample rate is
' derived from the device's channel list, so the device must hold channels at indexes 0 to 4.
Imports Pribero.Devices
Imports Pribero.Channels

Namespace Channels

    Public Class DI145AnalogVoltageIn
        Implements IAnalogVoltage
        Implements IIn


        Private _Device As IDevice
        Private _Enabled As Boolean
        ''' <summary>
        ''' Friend so assembly code can assign the channel's position; the constructor leaves it at
        ''' 0.
        ''' </summary>
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double

        ''' <summary>
        ''' The constructor fixes units, input level and input range to -10..10 and data to
        ''' -2048..2048, and no setter here changes them.
        ''' </summary>
        Private _UnitsRange As New Range(Of Double)
        Private _InputLevel As New Range(Of Double)
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)

        ''' <summary>
        ''' Calibration pair passed to Helpers.ConvertToVolts; the constructor never sets them, so
        ''' they stay 0 until assembly code assigns them.
        ''' </summary>
        Friend _slope As Double
        Friend _offset As Double

        ''' <summary>
        ''' Ring of DEFAULT_DATA_BUFFER_SIZE samples: _headIndex marks where the writing side has
        ''' reached, and _tailIndex marks the next sample GetData hands out.
        ''' </summary>
        Friend _channelBuffer() As Short
        Friend _channelQueue As Queue

        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        ''' <summary>
        ''' Lap counters compared by CalculateAvailablePoints: equal means head and tail are on the
        ''' same pass, one apart means the head is one lap ahead, more means it is further ahead.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0

        ''' <summary>
        ''' Holds the last result of the Available property.
        ''' </summary>
        Friend _Available As Integer = 0
        ''' <summary>
        ''' GetActualSampleRate only checks that this is positive; its size never reaches the
        ''' result.
        ''' </summary>
        Friend _sampleRate As Double


        ''' <summary>
        ''' Private, so callers must supply a device.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Sub New(ByVal device As IDevice)
            MyBase.new()

            _channelQueue = New Queue

            _channelBuffer = New Short(DEFAULT_DATA_BUFFER_SIZE - 1) {}
            _headIndex = 0
            _tailIndex = 0
            _Device = device
            _Enabled = False
            _Number = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 0
            _UnitsRange.Minimum = -10
            _UnitsRange.Maximum = 10
            _InputLevel.Minimum = -10
            _InputLevel.Maximum = 10
            _InputRange.Minimum = -10
            _InputRange.Maximum = 10
            _DataRange.Minimum = -2048
            _DataRange.Maximum = 2048
            _Available = 0
            _sampleRate = 100.0
        End Sub

        Public Property Enabled As Boolean Implements Pribero.Channels.IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements Pribero.Channels.IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property SampleRate As Double Implements Pribero.Channels.IChannel.SampleRate
            Get
                ' Reads as 240 divided by the number of enabled channels among 0 to 3; for
                ' example, two enabled channels give 120.
                Return GetActualSampleRate(_sampleRate)
            End Get
            Set(value As Double)
                ' Each of channels 0 to 3 must be a DI145AnalogVoltageIn, or the cast throws
                ' InvalidCastException.
                For index = 0 To 3
                    CType(_Device.Channels(index), DI145AnalogVoltageIn)._sampleRate = value
                Next
            End Set
        End Property

        ''' <summary>
        ''' The setter discards its value, so this always reads the LastPoint set in the
        ''' constructor.
        ''' </summary>
        Public Property OversamplingMethod As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(value As Channels.OversamplingMethod)
            End Set
        End Property

        ''' <summary>
        ''' The setter discards its value, so this stays at the constructor's 0.
        ''' </summary>
        Public Property OversamplingFactor As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(value As Double)
            End Set
        End Property


        Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
            ' Each raw value is mapped with _slope and _offset by the shared helper.
            Return Helpers.ConvertToVolts(Of T, Y)(rawData, _slope, _offset)
        End Function


        Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(value As Range(Of Double))
                'do nothing since only one input range is defined for AI-145
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Builds a new list on every read, with _InputRange as its sole entry.
                Dim list As New List(Of Range(Of Double))
                list.Add(_InputRange)
                Return list
            End Get
        End Property

#Region "data access"

        ''' <summary>
        ''' Recomputes the count under the device lock on every read; -1 means the reader's lap
        ''' counter is ahead of the writer's.
        ''' </summary>
        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                SyncLock _Device
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Copies size samples from the tail into buffer starting at index offset, waiting until
        ''' that many have arrived. Returns size, or -1 if anything throws, for example when a Short
        ''' cannot be stored in T or buffer is too short.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim copyPoints As Integer
            Dim pointsToFetch As Integer
            Dim bufferOffset As Integer

            pointsToFetch = size
            copyPoints = 0
            Dim realPointsInBuffer As Integer = 0
            bufferOffset = offset

            Try
                ' A size of zero or less skips the loop but still updates the device's interleaved
                ' tail and returns size.
                While pointsToFetch > 0
                    'make sure there are the requested number of (real) samples in the buffer
                    SyncLock _Device
                        ' The count is taken under one lock and the copy is done under a second,
                        ' so another block locking the device can run in between.
                        realPointsInBuffer = CalculateAvailablePoints()
                    End SyncLock
                    ' A negative or zero count copies nothing and the loop tests again at once, so
                    ' the call keeps spinning until samples arrive.
                    If realPointsInBuffer < 0 Then 'api buffer overrun 
                    ElseIf realPointsInBuffer = 0 Then
                    Else
                        SyncLock _Device
                            If realPointsInBuffer > pointsToFetch Then
                                copyPoints = pointsToFetch
                            Else
                                copyPoints = realPointsInBuffer
                            End If

                            ' Worked case: if the buffer held 1000 points, with the tail at 900
                            ' and 250 to copy, 100 come from 900..999 and 150 from 0..149, leaving
                            ' the tail at 150.
                            If _tailIndex + copyPoints > DEFAULT_DATA_BUFFER_SIZE Then
                                'copy up to the end of the buffer
                                Dim extra As Integer = (DEFAULT_DATA_BUFFER_SIZE - _tailIndex)
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, extra)
                                bufferOffset += extra
                                'copy the remaining points from the beginning of the buffer
                                Dim remainder As Integer = copyPoints - extra
                                Array.Copy(_channelBuffer, 0, buffer, bufferOffset, remainder)
                                bufferOffset += remainder
                                _tailIndex = copyPoints - extra
                                ' The tail has wrapped onto the head's lap, so the reader's
                                ' counter takes the writer's.
                                System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + copyPoints = DEFAULT_DATA_BUFFER_SIZE Then 'special case where the end of the segment is the end of the buffer
                                'copy up to the end of the buffer
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, copyPoints)
                                bufferOffset += copyPoints
                                ' Landing exactly on the end wraps the tail to 0, which also
                                ' counts as catching up a lap.
                                _tailIndex = 0
                                System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            Else
                                'copy into the user point array
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, copyPoints)
                                bufferOffset += copyPoints
                                _tailIndex = _tailIndex + copyPoints
                                ' When more than one lap behind, previous takes current's lap if the
                                ' head is past the tail and the lap before it otherwise.
                                If _previousWrapCount + 1 < _currentWrapCount Then
                                    ' For example, with previous 2 and current 5, previous becomes
                                    ' 5 if the head leads the new tail and 4 otherwise, so the
                                    ' counters are left at most one lap apart.
                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If
                            End If
                            pointsToFetch -= copyPoints
                            copyPoints = 0
                        End SyncLock
                    End If
                End While
                ' Publishes the tail as a position in the device's interleaved stream: a tail of
                ' 50 with 3 channels enabled gives 150. If the device is not a DI145, the cast
                ' throws and the caller gets -1 even though samples were copied.
                CType(_Device, DI145)._interleavedTailIndex = _tailIndex * CType(_Device, DI145)._channelsEnabled
                Return size
            Catch ex As Exception
                Return -1 'failure
            End Try


        End Function


#End Region

        ''' <summary>
        ''' Same lap gives head minus tail, floored at 0. Two or more laps apart gives a full
        ''' buffer. One lap apart gives a full buffer when the head has reached the tail, and
        ''' otherwise the size less the gap, e.g. 1000 - (900 - 100) = 200. A reader counter ahead
        ''' of the writer's, or an exception, gives -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Dim pointsAvailable As Integer

            Try

                'This is essentially the ACTUAL number of points available to this channel!!! 
                If _previousWrapCount = _currentWrapCount Then
                    pointsAvailable = _headIndex - _tailIndex
                    If pointsAvailable < 0 Then pointsAvailable = 0
                    Return pointsAvailable
                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                Else
                    If _previousWrapCount < _currentWrapCount Then
                        If _headIndex >= _tailIndex Then
                            Return DEFAULT_DATA_BUFFER_SIZE
                        Else
                            pointsAvailable = (DEFAULT_DATA_BUFFER_SIZE - (_tailIndex - _headIndex))
                            If pointsAvailable < 0 Then pointsAvailable = 0
                            Return pointsAvailable
                        End If
                    Else
                        Return -1
                    End If
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Utility Function to Determine Size of Instantaneous Scan List
        ''' based on Enabled status of Analog, Tach or Alarm Channels
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetScanListSize() As Integer
            Dim scanListSize As Integer
            scanListSize = 0
            Dim i As Integer
            ' Only indexes 0 to 3 are counted, so an enabled channel 4 does not lower the
            ' per-channel rate.
            For i = 0 To 3 Step 1
                If _Device.Channels(i).Enabled = True Then
                    scanListSize = scanListSize + 1
                End If
            Next i
            Return scanListSize
        End Function

        ''' <summary>
        ''' 	Function returns the actual sample rate based on number of active channels
        ''' </summary>
        ''' <param name="_desiredSampleRate">
        ''' a <see cref="Double"/>
        ''' [in] Desired sample rate
        ''' </param>
        ''' <returns>a <see cref="System.Double"/></returns>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            ' Zero, a negative rate or NaN all fail this test and make the SampleRate getter throw
            ' ArgumentException.
            If Not (_desiredSampleRate > 0) Then
                Throw New ArgumentException
            End If

            Dim deviceScanListSize As Integer = GetScanListSize()

            If (deviceScanListSize > 0) Then
                ' The fixed 240 total is split evenly among enabled channels 0 to 3; four enabled
                ' give 60 each.
                Return 240.0 / deviceScanListSize
            End If

            ' With none of 0 to 3 enabled, an enabled channel 4 gets the whole 240; with nothing
            ' enabled, the result is 0.
            If (_Device.Channels(4).Enabled = True And deviceScanListSize = 0) Then
                Return 240.0
            End If

            Return 0
        End Function
    End Class

End Namespace
