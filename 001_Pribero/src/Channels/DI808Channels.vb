' Three DI808 input channel classes, for voltage, digital and thermocouple inputs, each hold an
' Int16 ring buffer and hand its samples to callers through GetData. After construction they only
' read the head index and _currentWrapCount, both Friend fields writable elsewhere in the
' assembly, while GetData moves the tail and _previousWrapCount. Available and GetData read these
' indices only under SyncLock on the device object. Each GetData then writes the tail, scaled by
' the enabled-channel count, into the device's _interleavedTailIndex. The voltage channel snaps a
' requested range to the nearest of twelve, and the thermocouple channel picks its range from
' Type.
Imports Pribero.Channels
Imports Pribero.Devices
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace Channels

#Region "DI-808"

''' <summary>Represents a characteristics of FULL scale Voltage Input. 
''' </summary>
''' <remarks>This class represents a characteristics of FULL scale Voltage Input.
''' Object of this class are NEVER created directly, but used with other
''' framework classes.
''' </remarks>
Public Class DI808AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn

    ''' <summary>
    ''' Also serves as the lock object for the ring-buffer indices, and is cast to DI808 for the
    ''' sample rate and the interleaved tail. Any other device type makes those casts throw
    ''' InvalidCastException, which GetData turns into -1.
    ''' </summary>
    Private _Device As Devices.IDevice

    ''' <summary>
    ''' Only stored and reported: GetData and Available read the buffer whether or not the channel
    ''' is enabled.
    ''' </summary>
    Private _Enabled As Boolean

    ''' <summary>
    ''' Starts at 0 and is never changed in this class; being Friend, it is writable from elsewhere
    ''' in the assembly, and Number only reads it.
    ''' </summary>
    Friend _Number As Integer

    ''' <summary>
    ''' Fixed at LastPoint, and the factor below at 1, because both setters throw
    ''' NotImplementedException instead of storing a value.
    ''' </summary>
    Private _AcquisitionMethod As OversamplingMethod

    Private _OverSamplingFactor As Double

    Private _InputRange As New Range(Of Double)

    ''' <summary>
    ''' Raw count range of a 14-bit sample, -8192 to 8192.
    ''' </summary>
    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    ''' <summary>
    ''' Volts per raw count and volts at count 0. After construction only the InputRange setter
    ''' writes them, so they follow the stored range, and ConvertToVolts passes them to Helpers.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double

    ''' <summary>
    ''' Ring buffer of 1,000,000 samples. The tail is where GetData reads next and the head is the
    ''' end of the written data.
    ''' </summary>
    Friend _channelBuffer() As Int16
    Friend _channelQueue As Queue
    ''' <summary>
    ''' Both indices run from 0 to DEFAULT_DATA_BUFFER_SIZE - 1; GetData moves only the tail, and no
    ''' method here writes the head after construction.
    ''' </summary>
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' CalculateAvailablePoints compares the two counts. Equal means head and tail are on the same
    ''' lap, one apart is read as the head being a lap ahead, and two or more apart means the full
    ''' buffer counts as unread. GetData writes only _previousWrapCount.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    ''' <summary>
    ''' Cache of the last count computed by Available; GetData computes its own count and never
    ''' reads this.
    ''' </summary>
    Friend _Available As Integer = 0
    ''' <summary>
    ''' Twelve symmetric ranges from ±50 V down to ±0.01 V. GetInputRange derives the gain code from
    ''' the position in this list, so do not reorder or insert entries.
    ''' </summary>
    Friend _inputRangeList As New List(Of Range(Of Double))
    ''' <summary>
    ''' Gain code set by GetInputRange: list positions 0 to 5 give codes 8 to 13, and positions 6 to
    ''' 11 give codes 0 to 5.
    ''' </summary>
    Friend _gainIndex As Integer

    ''' <summary>
    ''' Allocates the ring buffer, clears both indices and adds the twelve ranges in the order the
    ''' gain codes depend on. It then selects ±50 V through the InputRange setter, so the gain code,
    ''' slope and offset are set before first use.
    ''' </summary>
    Public Sub New(ByVal device As Devices.IDevice)
        Me._channelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}
        Me._headIndex = 0
        Me._tailIndex = 0
        Me._Available = 0
        Me._Device = device
        Me._Enabled = False
        Me._Number = 0
        Me._AcquisitionMethod = OversamplingMethod.LastPoint
        Me._OverSamplingFactor = 1
        Me._InputRange.Minimum = -50
        Me._InputRange.Maximum = 50
        Me._DataRange.Minimum = -8192
        Me._DataRange.Maximum = 8192
        Me._gainIndex = 0
        Dim VoltageIn_50 As New Range(Of Double)
        VoltageIn_50.Maximum = 50
        VoltageIn_50.Minimum = -50
        _inputRangeList.Add(VoltageIn_50)

        Dim VoltageIn_25 As New Range(Of Double)
        VoltageIn_25.Maximum = 25
        VoltageIn_25.Minimum = -25
        _inputRangeList.Add(VoltageIn_25)

        Dim VoltageIn_10 As New Range(Of Double)
        VoltageIn_10.Maximum = 10
        VoltageIn_10.Minimum = -10
        _inputRangeList.Add(VoltageIn_10)

        Dim VoltageIn_5 As New Range(Of Double)
        VoltageIn_5.Maximum = 5
        VoltageIn_5.Minimum = -5
        _inputRangeList.Add(VoltageIn_5)

        Dim VoltageIn_2_5 As New Range(Of Double)
        VoltageIn_2_5.Maximum = 2.5
        VoltageIn_2_5.Minimum = -2.5
        _inputRangeList.Add(VoltageIn_2_5)

        Dim VoltageIn_1 As New Range(Of Double)
        VoltageIn_1.Maximum = 1
        VoltageIn_1.Minimum = -1
        _inputRangeList.Add(VoltageIn_1)

        Dim VoltageIn_0_5 As New Range(Of Double)
        VoltageIn_0_5.Maximum = 0.5
        VoltageIn_0_5.Minimum = -0.5
        _inputRangeList.Add(VoltageIn_0_5)

        Dim VoltageIn_0_25 As New Range(Of Double)
        VoltageIn_0_25.Maximum = 0.25
        VoltageIn_0_25.Minimum = -0.25
        _inputRangeList.Add(VoltageIn_0_25)

        Dim VoltageIn_0_1 As New Range(Of Double)
        VoltageIn_0_1.Maximum = 0.1
        VoltageIn_0_1.Minimum = -0.1
        _inputRangeList.Add(VoltageIn_0_1)

        Dim VoltageIn_0_05 As New Range(Of Double)
        VoltageIn_0_05.Maximum = 0.05
        VoltageIn_0_05.Minimum = -0.05
        _inputRangeList.Add(VoltageIn_0_05)

        Dim VoltageIn_0_025 As New Range(Of Double)
        VoltageIn_0_025.Maximum = 0.025
        VoltageIn_0_025.Minimum = -0.025
        _inputRangeList.Add(VoltageIn_0_025)

        Dim VoltageIn_0_01 As New Range(Of Double)
        VoltageIn_0_01.Maximum = 0.01
        VoltageIn_0_01.Minimum = -0.01
        _inputRangeList.Add(VoltageIn_0_01)
        ' Runs the setter once with a new Range; whatever range, gain code and scale it selects is
        ' replaced by the next line.
        InputRange = New Range(Of Double)
        ' ±50 V matches entry 0 exactly, so GetInputRange keeps gain code 8, and the setter yields
        ' a slope of 100 / 16384 ≈ 0.0061 V per count and an offset of 0.
        Me.InputRange = VoltageIn_50
    End Sub

#Region "IChannel Members"

    ''' <summary>
    ''' The raw count range is fixed by the constructor and does not follow the selected input
    ''' range.
    ''' </summary>
    Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
        Get
            Return Me._DataRange
        End Get
    End Property

    Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
        Get
            Return Me._Enabled
        End Get
        Set(ByVal value As Boolean)
            Me._Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
        Get
            Return Me._Number
        End Get
    End Property

    Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return Me._OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod() As Pribero.Channels.OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return Me._AcquisitionMethod
        End Get
        Set(ByVal value As Pribero.Channels.OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' The getter asks the device for the rate it will run at, given the stored per-channel request
    ''' and the count from GetMaxChannelsEnabled. The setter only stores the request on the device,
    ''' where every channel of that device reads it back.
    ''' </summary>
    Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
        Get
            Dim actualSR As Double
            actualSR = (CType(Me._Device, DI808)).GetActualSampleRate((CType(Me._Device, DI808))._SampleRatePerChannel, (CType(Me._Device, DI808)).GetMaxChannelsEnabled)
            Return actualSR
        End Get
        Set(ByVal value As Double)
            CType(Me._Device, DI808)._SampleRatePerChannel = value
        End Set
    End Property

#End Region

#Region "IIn Members"

    ''' <summary>
    ''' Locks the device so head, tail and both wrap counts are read as one set. -1 means
    ''' CalculateAvailablePoints found _previousWrapCount ahead of _currentWrapCount, or it failed.
    ''' </summary>
    Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
        Get
            Dim result As Integer
            ' This is the same lock object GetData uses, so a count here can't interleave with a
            ' copy there.
            SyncLock Me._Device
                Me._Available = CalculateAvailablePoints()
                result = Me._Available
            End SyncLock
            Return result
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Blocks until exactly size samples are copied into buffer from offset. Each pass recounts
    ''' what is waiting and copies up to what remains, so with an empty ring the loop keeps polling,
    ''' and a -1 count is treated like 0. Returns size, or -1 on any exception, such as a buffer
    ''' shorter than offset + size or a T that Array.Copy cannot widen Int16 into (Int16, Int32 or
    ''' Double work). Passes finished before an exception have already moved the tail. A size of 0
    ''' or less copies nothing but still publishes the tail.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
        Dim remaining As Integer = size
        Dim sizeToCopy As Integer = 0
        Dim availablePoints As Integer = 0
        Dim currentOffset As Integer = offset
        Dim nextSizeToCopy As Integer
        Dim result As Integer
        Try
            While remaining > 0
                SyncLock _Device
                    ' The lock is released between counting and copying, so another thread can
                    ' move the indices in between.
                    availablePoints = CalculateAvailablePoints()
                End SyncLock

                'Check if we have data
                If availablePoints < 0 Then
                    'Error
                ElseIf availablePoints = 0 Then
                    'Nothing to do
                Else
                    ' sizeToCopy is the smaller of the waiting count and what the caller still
                    ' needs: 300 waiting with 200 remaining copies 200.
                    SyncLock _Device
                        'Size of data to copy
                        If availablePoints > remaining Then
                            sizeToCopy = remaining
                        Else
                            sizeToCopy = availablePoints
                        End If
                        'check if head"already crossed the tail
                        If (Me._tailIndex + sizeToCopy) > DEFAULT_DATA_BUFFER_SIZE Then
                            'We need to copy in two stages
                            nextSizeToCopy = DEFAULT_DATA_BUFFER_SIZE - Me._tailIndex
                            ' Example: tail 999,900 and sizeToCopy 200 copy the last 100 entries
                            ' here and entries 0 to 99 in the second copy, leaving the tail at
                            ' 100.
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, nextSizeToCopy)
                            currentOffset = currentOffset + nextSizeToCopy
                            Dim length As Integer = sizeToCopy - nextSizeToCopy
                            'Buffer will wrap to a second time
                            Array.Copy(Me._channelBuffer, 0, buffer, currentOffset, length)
                            currentOffset = currentOffset + length

                            ' After passing the end, the wrap counts are made equal, so the next
                            ' count is head - tail from the new tail.
                            Me._tailIndex = sizeToCopy - nextSizeToCopy
                            'The head is moved once, the tail is moved twice
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        ElseIf (Me._tailIndex + sizeToCopy) = DEFAULT_DATA_BUFFER_SIZE Then
                            'Buffer will get filled completly, the tail will wrap to the
                            'beginning and the previous will now be the last
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy
                            ' Tail 999,800 plus 200 lands exactly on 1,000,000, so one copy
                            ' suffices and the tail resets to 0 instead of pointing past the
                            ' array.
                            Me._tailIndex = 0
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        Else
                            ' No wrap: tail 1,000 with 200 copies entries 1,000 to 1,199 and
                            ' leaves the tail at 1,200.
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy

                            Me._tailIndex = Me._tailIndex + sizeToCopy

                            'If the tail caught up to the proper wrap point, increment the
                            'previous wrap count.
                            If (Me._previousWrapCount + 1 < Me._currentWrapCount) Then
                                ' Example: counts 3 and 5 after the copy become 5 and 5 if the
                                ' head (500) is ahead of the tail (400), and 4 and 5 if the head
                                ' (300) is not.
                                If Me._headIndex > Me._tailIndex Then
                                    'The head didn't cross the tail, So we are still 1 wrap behind.
                                    Me._previousWrapCount = Me._currentWrapCount
                                Else
                                    'The head crossed the tail before the tail caught up
                                    'So we are 2 count behind.
                                    Me._previousWrapCount = Me._currentWrapCount - 1
                                End If
                            End If
                        End If
                        ' remaining falls only by what was copied, so the loop ends exactly when
                        ' size samples are out.
                        remaining = remaining - sizeToCopy
                        sizeToCopy = 0
                    End SyncLock
                End If
            End While
            ' The per-channel tail times the enabled-channel count becomes an interleaved
            ' position: tail 100 with 4 channels gives 400. All three channel classes write this
            ' same device field, so it holds the position of whichever channel read last.
            CType(Me._Device, DI808)._interleavedTailIndex = (Me._tailIndex * (CType(Me._Device, DI808))._channelsEnabled)

            'Return data length
            result = size


            Return result
        Catch ex As Exception
            ' Reached on any exception, including InvalidCastException when the device is not a
            ' DI808; samples already copied stay in buffer.
            result = -1
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Raw counts to volts through the slope and offset this channel computes at Start.
    ''' </summary>
    Public Function ConvertToVolts(Of T, Y)(ByVal rawData() As T) As Y() Implements IAnalogVoltage.ConvertToVolts
        ' For ±10 V, raw 8192 gives 8192 × 20 / 16384 + 0 = 10 V, and raw -4096 gives -5 V.
        Return Helpers.ConvertToVolts(Of T, Y)(rawData, _slope, _offset)
    End Function

#Region "IVoltage"

    Public Property InputRange() As Range(Of Double) Implements Pribero.Channels.IVoltage.InputRange
        Get
            Return Me._InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            ' Snap to the nearest supported range before deriving the scale, so the stored range
            ' can differ from value. The slope is spread over 16384 counts: ±10 V gives 20 / 16384
            ' ≈ 0.00122 V per count with offset 0. The offset reads InputRange, which already
            ' returns the new range, so this line must stay after the assignment.
            _InputRange = GetInputRange(value)
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
            _offset = (InputRange.Maximum + InputRange.Minimum) / 2
        End Set
    End Property

    ''' <summary>
    ''' Returns the channel's own list, not a copy, so adding, removing or reordering entries
    ''' through it changes the positions GetInputRange turns into gain codes.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Callers in this class hold the device lock. With 1,000,000 entries, equal counts with head
    ''' 500 and tail 200 give 300, and counts one apart with head 100 and tail 999,900 give 200.
    ''' Counts one apart with the head not behind the tail, or two or more apart, give 1,000,000.
    ''' _previousWrapCount ahead of _currentWrapCount gives -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        'caclulate number of points to be read from the buffer
        Dim points As Integer
        Try
            If Me._previousWrapCount = Me._currentWrapCount Then
                points = (Me._headIndex - Me._tailIndex)
                ' On the same lap, a head behind the tail is clamped to 0 rather than reported as
                ' negative.
                If points < 0 Then
                    points = 0
                End If
                Return points
            ElseIf Me._previousWrapCount < (Me._currentWrapCount - 1) Then
                Return DEFAULT_DATA_BUFFER_SIZE
            ElseIf Me._previousWrapCount < Me._currentWrapCount Then
                ' One lap ahead with the head not behind the tail means every entry counts as
                ' unread, so the full size is returned rather than a difference.
                If Me._headIndex >= Me._tailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                End If
                ' Otherwise the unread span wraps, running from the tail to the array end and then
                ' from 0 up to the head.
                points = DEFAULT_DATA_BUFFER_SIZE - (Me._tailIndex - Me._headIndex)
                If points < 0 Then
                    points = 0
                End If
                Return points
            End If
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Picks the entry whose Maximum is nearest the requested Maximum, using the nearer Minimum
    ''' only to break ties; strict comparisons keep the earlier entry on a full tie. ±3 V is 0.5
    ''' from ±2.5 and 2 from ±5 or ±1, so ±2.5 wins with code 12. ±7.5 ties ±10 and ±5 at both ends,
    ''' so ±10 (code 10) stays. -10 to +5 V selects ±5 V because the Maximum distance decides first.
    ''' The parameter shadows the field of the same name.
    ''' </summary>
    Private Function GetInputRange(ByVal _DesiredInputRange As Range(Of Double)) As Range(Of Double)
        ' Starts at 8, the code of entry 0, which is also the first candidate, so an exact ±50 V
        ' request needs no update.
        Me._gainIndex = 8
        Dim displayRange As New Range(Of Double)
        Dim nearestRange As Range(Of Double)
        Dim displayMax, displayMin As Double
        nearestRange = Me._inputRangeList(0)
        displayMax = Math.Abs(nearestRange.Maximum - _DesiredInputRange.Maximum)
        displayMin = Math.Abs(nearestRange.Minimum - _DesiredInputRange.Minimum)
        ' Entry 0 is compared with itself first and never replaces itself.
        For index As Integer = 0 To 5
            displayRange = Me._inputRangeList(index)
            If displayMax > Math.Abs(displayRange.Maximum - _DesiredInputRange.Maximum) Then
                nearestRange = displayRange
                Me._gainIndex = index + 8
                displayMax = Math.Abs(nearestRange.Maximum - _DesiredInputRange.Maximum)
                displayMin = Math.Abs(nearestRange.Minimum - _DesiredInputRange.Minimum)
            ElseIf displayMax = Math.Abs(displayRange.Maximum - _DesiredInputRange.Maximum) Then
                If displayMin > Math.Abs(displayRange.Minimum - _DesiredInputRange.Minimum) Then
                    nearestRange = displayRange
                    Me._gainIndex = index + 8
                    displayMax = Math.Abs(nearestRange.Maximum - _DesiredInputRange.Maximum)
                    displayMin = Math.Abs(nearestRange.Minimum - _DesiredInputRange.Minimum)
                End If
            End If
        Next
        ' The same search continues over the smaller ranges, from ±0.5 V down; only the code
        ' formula differs.
        For index As Integer = 6 To 11
            displayRange = Me._inputRangeList(index)
            If displayMax > Math.Abs(displayRange.Maximum - _DesiredInputRange.Maximum) Then
                nearestRange = displayRange
                Me._gainIndex = index - 6
                displayMax = Math.Abs(nearestRange.Maximum - _DesiredInputRange.Maximum)
                displayMin = Math.Abs(nearestRange.Minimum - _DesiredInputRange.Minimum)
            ElseIf displayMax = Math.Abs(displayRange.Maximum - _DesiredInputRange.Maximum) Then
                If displayMin > Math.Abs(displayRange.Minimum - _DesiredInputRange.Minimum) Then
                    nearestRange = displayRange
                    Me._gainIndex = index - 6
                    displayMax = Math.Abs(nearestRange.Maximum - _DesiredInputRange.Maximum)
                    displayMin = Math.Abs(nearestRange.Minimum - _DesiredInputRange.Minimum)
                End If
            End If
        Next
        Return nearestRange
    End Function

End Class

''' <summary>
''' Digital input channel with the same ring-buffer reading as DI808AnalogVoltageIn, but with a
''' fixed 0 to 1 range and no scaling: nothing in it sets the slope, offset or gain code.
''' </summary>
Public Class DI808DigitalIn
    Implements IDigital
    Implements IIn

    ''' <summary>
    ''' Lock object and DI808 cast target, as in the voltage channel.
    ''' </summary>
    Private _Device As Devices.IDevice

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
    ''' <summary>
    ''' Holds the one 0 to 1 range added by the constructor; PossibleInputRanges does not return
    ''' this list.
    ''' </summary>
    Friend _inputRangeList As List(Of Range(Of Double))
    Friend _gainIndex As Integer

    ''' <summary>
    ''' Sets the fixed 0 to 1 range and data range and a one-entry range list; the buffer and
    ''' indices start empty as in the voltage channel.
    ''' </summary>
    Public Sub New(ByVal device As Devices.IDevice)
        Me._inputRangeList = New List(Of Range(Of Double))
        Me._channelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}
        Me._headIndex = 0
        Me._tailIndex = 0
        Me._Device = device
        Me._Enabled = False
        Me._Number = 0
        Me._OverSamplingFactor = 1
        Me._InputRange.Minimum = 0
        Me._InputRange.Maximum = 1
        Me._DataRange.Minimum = 0
        Me._DataRange.Maximum = 1
        Me._Available = 0
        Me._AcquisitionMethod = OversamplingMethod.LastPoint
        Dim DigitalIn As New Range(Of Double)
        DigitalIn.Maximum = 1
        DigitalIn.Minimum = 0
        _inputRangeList.Add(DigitalIn)
        InputRange = New Range(Of Double)
        Me.InputRange = Me._InputRange
    End Sub

#Region "IChannel Members"

    Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
        Get
            Return Me._DataRange
        End Get
    End Property

    Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
        Get
            Return Me._Enabled
        End Get
        Set(ByVal value As Boolean)
            Me._Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
        Get
            Return Me._Number
        End Get
    End Property

    Public Property OversamplingFactor() As Double
        Get
            Return Me._OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod() As Pribero.Channels.OversamplingMethod
        Get
            Return Me._AcquisitionMethod
        End Get
        Set(ByVal value As Pribero.Channels.OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' As in the voltage channel, except that the channel count passed to GetActualSampleRate is
    ''' the device's _channelsEnabled.
    ''' </summary>
    Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
        Get
            Dim actualSR As Double
            actualSR = (CType(Me._Device, DI808)).GetActualSampleRate((CType(Me._Device, DI808))._SampleRatePerChannel, (CType(Me._Device, DI808))._channelsEnabled)
            Return actualSR
        End Get
        Set(ByVal value As Double)
            CType(Me._Device, DI808)._SampleRatePerChannel = value
        End Set
    End Property

#End Region

#Region "IDigital Members"

    ''' <summary>
    ''' Always reports Input without consulting the device; assigning a direction throws
    ''' NotImplementedException.
    ''' </summary>
    Public Property Direction() As IODirection Implements Pribero.Channels.IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(ByVal value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property

#End Region

#Region "IIn Members"

    ''' <summary>
    ''' Same locking and -1 meaning as DI808AnalogVoltageIn.Available.
    ''' </summary>
    Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
        Get
            Dim result As Integer
            SyncLock Me._Device
                Me._Available = CalculateAvailablePoints()
                result = Me._Available
            End SyncLock
            Return result
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Same algorithm, return values and write to the device's _interleavedTailIndex as
    ''' DI808AnalogVoltageIn.GetData. The three copies have to stay in step, so a change to one
    ''' belongs in all three.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
        Dim remaining As Integer = size
        Dim sizeToCopy As Integer = 0
        Dim availablePoints As Integer = 0
        Dim currentOffset As Integer = offset
        Dim nextSizeToCopy As Integer
        Dim result As Integer
        Try
            While remaining > 0
                SyncLock _Device
                    availablePoints = CalculateAvailablePoints()
                End SyncLock

                'Check if we have data
                If availablePoints < 0 Then
                    'Error
                ElseIf availablePoints = 0 Then
                    'Nothing to do
                Else
                    SyncLock _Device
                        'Size of data to copy
                        If availablePoints > remaining Then
                            sizeToCopy = remaining
                        Else
                            sizeToCopy = availablePoints
                        End If
                        'check if head"already crossed the tail
                        If (Me._tailIndex + sizeToCopy) > DEFAULT_DATA_BUFFER_SIZE Then
                            'We need to copy in two stages
                            nextSizeToCopy = DEFAULT_DATA_BUFFER_SIZE - Me._tailIndex
                            ' Same two-stage copy as the voltage channel: tail 999,900 with 200 to
                            ' copy ends with the tail at 100.
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, nextSizeToCopy)
                            currentOffset = currentOffset + nextSizeToCopy
                            Dim length As Integer = sizeToCopy - nextSizeToCopy
                            'Buffer will wrap to a second time
                            Array.Copy(Me._channelBuffer, 0, buffer, currentOffset, length)
                            currentOffset = currentOffset + length

                            Me._tailIndex = sizeToCopy - nextSizeToCopy
                            'The head is moved once, the tail is moved twice
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        ElseIf (Me._tailIndex + sizeToCopy) = DEFAULT_DATA_BUFFER_SIZE Then
                            'Buffer will get filled completly, the tail will wrap to the
                            'beginning and the previous will now be the last
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy
                            Me._tailIndex = 0
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        Else
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy

                            Me._tailIndex = Me._tailIndex + sizeToCopy

                            'If the tail caught up to the proper wrap point, increment the
                            'previous wrap count.
                            If (Me._previousWrapCount + 1 < Me._currentWrapCount) Then
                                ' Same lap correction as the voltage channel: the head's position
                                ' relative to the new tail decides between _currentWrapCount and
                                ' one less.
                                If Me._headIndex > Me._tailIndex Then
                                    'The head didn't cross the tail, So we are still 1 wrap behind.
                                    Me._previousWrapCount = Me._currentWrapCount
                                Else
                                    'The head crossed the tail before the tail caught up
                                    'So we are 2 count behind.
                                    Me._previousWrapCount = Me._currentWrapCount - 1
                                End If
                            End If
                        End If
                        remaining = remaining - sizeToCopy
                        sizeToCopy = 0
                    End SyncLock
                End If
            End While
            ' Overwrites the same device field the other channel classes write, using this
            ' channel's tail times the enabled-channel count.
            CType(Me._Device, DI808)._interleavedTailIndex = (Me._tailIndex * (CType(Me._Device, DI808))._channelsEnabled)
            'Return data length
            result = size

            Return result
        Catch ex As Exception
            result = -1
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Stores the value as given: there is no snapping to a supported range, no gain code, slope or
    ''' offset, and no interface member bound to it.
    ''' </summary>
    Public Property InputRange() As Range(Of Double)
        Get
            Return Me._InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            Me._InputRange = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh one-item list around the current _InputRange on each call, so adding to the
    ''' result has no effect on the channel.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
        Get
            Dim result As New List(Of Range(Of Double))
            result.Add(Me._InputRange)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Callable only inside this class; outside code must pass a device.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Same classification as DI808AnalogVoltageIn.CalculateAvailablePoints; both callers here hold
    ''' the device lock.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        'caclulate number of points to be read from the buffer
        Dim points As Integer
        Try
            If Me._previousWrapCount = Me._currentWrapCount Then
                points = Me._headIndex - Me._tailIndex
                If points < 0 Then
                    points = 0
                End If
                Return points
            ElseIf Me._previousWrapCount < (Me._currentWrapCount - 1) Then
                Return DEFAULT_DATA_BUFFER_SIZE
            ElseIf Me._previousWrapCount < Me._currentWrapCount Then
                If Me._headIndex >= Me._tailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                End If
                points = DEFAULT_DATA_BUFFER_SIZE - (Me._tailIndex - Me._headIndex)
                If points < 0 Then
                    points = 0
                End If
                Return points
            End If
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Class

''' <summary>
''' Thermocouple input channel that reads its ring buffer exactly as the other two do, with the
''' range, gain code, slope and offset chosen by Type rather than by InputRange.
''' </summary>
Public Class DI808ThermocoupleIn
    Implements IThermocouple
    Implements IIn

    Private _Device As Devices.IDevice

    Private _Enabled As Boolean

    Friend _Number As Integer

    Private _AcquisitionMethod As OversamplingMethod

    Private _OverSamplingFactor As Double

    Private _InputRange As New Range(Of Double)

    Private _DataRange As New Range(Of Double)
    Private _DesiredInputRange As New Range(Of Double)
    ''' <summary>
    ''' Recomputed by the Type setter from the selected range.
    ''' </summary>
    Friend _slope As Double
    Friend _offset As Double
    Friend _channelBuffer() As Int16
    Friend _channelQueue As Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    ''' <summary>
    ''' The seven ranges offered through PossibleInputRanges. GetInputRange never reads them, so
    ''' editing them changes what is offered but not what Type selects.
    ''' </summary>
    Friend _inputRangeList As New List(Of Range(Of Double))
    ''' <summary>
    ''' Set from a fixed code per type in GetInputRange, not from a list position.
    ''' </summary>
    Friend _gainIndex As Integer

    ''' <summary>
    ''' Sets up the buffer and indices as the other channels do, lists the seven type ranges, and
    ''' leaves the channel on type J through the Type setter.
    ''' </summary>
    Public Sub New(ByVal device As Devices.IDevice)
        Me._channelBuffer = New Int16(DEFAULT_DATA_BUFFER_SIZE - 1) {}
        Me._headIndex = 0
        Me._tailIndex = 0
        Me._Available = 0
        Me._Device = device
        Me._Enabled = False
        Me._Number = 0
        Me._AcquisitionMethod = OversamplingMethod.LastPoint
        Me._OverSamplingFactor = 1
        ' Replaced at the end of the constructor by type J's -210 to 1200.
        Me._InputRange.Minimum = -200
        Me._InputRange.Maximum = 1200
        Me._DataRange.Minimum = -8192
        Me._DataRange.Maximum = 65536
        Me._gainIndex = 0
        Me._TCType = TCType.J
        ' Ranges are listed in the order J, K, T, B, R, E, N. Type S has a case in GetInputRange
        ' but no entry here.
        Dim TcType_J As New Range(Of Double)
        TcType_J.Maximum = 1200
        TcType_J.Minimum = -210
        _inputRangeList.Add(TcType_J)

        Dim TcType_K As New Range(Of Double)
        TcType_K.Maximum = 1372
        TcType_K.Minimum = -200
        _inputRangeList.Add(TcType_K)

        Dim TcType_T As New Range(Of Double)
        TcType_T.Maximum = 400
        TcType_T.Minimum = -200
        _inputRangeList.Add(TcType_T)

        Dim TcType_B As New Range(Of Double)
        TcType_B.Maximum = 1820
        TcType_B.Minimum = 250
        _inputRangeList.Add(TcType_B)

        Dim TcType_R As New Range(Of Double)
        TcType_R.Maximum = 1768
        TcType_R.Minimum = -50
        _inputRangeList.Add(TcType_R)

        Dim TcType_E As New Range(Of Double)
        TcType_E.Maximum = 1000
        TcType_E.Minimum = -200
        _inputRangeList.Add(TcType_E)

        Dim TcType_N As New Range(Of Double)
        TcType_N.Maximum = 1300
        TcType_N.Minimum = -200
        _inputRangeList.Add(TcType_N)

        ' InputRange's setter discards its value; the Type setter sets the range, gain code,
        ' slope and offset of type J.
        Me.InputRange = New Range(Of Double)
        Me.Type = TCType.J
    End Sub

#Region "IIn Members"

    ''' <summary>
    ''' Same locking and -1 meaning as DI808AnalogVoltageIn.Available.
    ''' </summary>
    Public ReadOnly Property Available() As Integer Implements Pribero.Channels.IIn.Available
        Get
            Dim result As Integer
            SyncLock Me._Device
                Me._Available = CalculateAvailablePoints()
                result = Me._Available
            End SyncLock
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Same algorithm as DI808AnalogVoltageIn.GetData: it blocks until size samples are copied and
    ''' returns size, or -1 on any exception.
    ''' </summary>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IIn.GetData
        Dim remaining As Integer = size
        Dim sizeToCopy As Integer = 0
        Dim availablePoints As Integer = 0
        Dim currentOffset As Integer = offset
        Dim nextSizeToCopy As Integer
        Try
            While remaining > 0
                SyncLock _Device
                    availablePoints = CalculateAvailablePoints()
                End SyncLock

                'Check if we have data
                If availablePoints < 0 Then
                    'Error
                ElseIf availablePoints = 0 Then
                    'Nothing to do
                Else
                    SyncLock _Device
                        'Size of data to copy
                        If availablePoints > remaining Then
                            sizeToCopy = remaining
                        Else
                            sizeToCopy = availablePoints
                        End If
                        'check if head"already crossed the tail
                        If (Me._tailIndex + sizeToCopy) > DEFAULT_DATA_BUFFER_SIZE Then
                            'We need to copy in two stages
                            nextSizeToCopy = DEFAULT_DATA_BUFFER_SIZE - Me._tailIndex
                            ' Two-stage copy across the array end, with the same tail and
                            ' wrap-count updates as the voltage channel.
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, nextSizeToCopy)
                            currentOffset = currentOffset + nextSizeToCopy
                            Dim length As Integer = sizeToCopy - nextSizeToCopy
                            'Buffer will wrap to a second time
                            Array.Copy(Me._channelBuffer, 0, buffer, currentOffset, length)
                            currentOffset = currentOffset + length

                            Me._tailIndex = sizeToCopy - nextSizeToCopy
                            'The head is moved once, the tail is moved twice
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        ElseIf (Me._tailIndex + sizeToCopy) = DEFAULT_DATA_BUFFER_SIZE Then
                            'Buffer will get filled completly, the tail will wrap to the
                            'beginning and the previous will now be the last
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy
                            Me._tailIndex = 0
                            Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                        Else
                            Array.Copy(Me._channelBuffer, Me._tailIndex, buffer, currentOffset, sizeToCopy)
                            currentOffset = currentOffset + sizeToCopy

                            Me._tailIndex = Me._tailIndex + sizeToCopy

                            'If the tail caught up to the proper wrap point, increment the
                            'previous wrap count.
                            If (Me._previousWrapCount + 1 < Me._currentWrapCount) Then
                                ' Same lap correction as in the voltage channel.
                                If Me._headIndex > Me._tailIndex Then
                                    'The head didn't cross the tail, So we are still 1 wrap behind.
                                    Me._previousWrapCount = Me._currentWrapCount
                                Else
                                    'The head crossed the tail before the tail caught up
                                    'So we are 2 count behind.
                                    Me._previousWrapCount = Me._currentWrapCount - 1
                                End If
                            End If
                        End If
                        remaining = remaining - sizeToCopy
                        sizeToCopy = 0
                    End SyncLock
                End If
            End While
            ' Writes this channel's position into the device field that the other channel classes
            ' also write.
            CType(Me._Device, DI808)._interleavedTailIndex = (Me._tailIndex * (CType(Me._Device, DI808))._channelsEnabled)

            'Return data length
            Return size

        Catch ex As Exception
            ' Any exception, including a failed cast to DI808, ends the read with -1 after earlier
            ' passes have already moved the tail.
            Return -1
        End Try
    End Function

#End Region

#Region "IVoltage"

    ''' <summary>
    ''' The getter reflects the range last chosen through Type.
    ''' </summary>
    Public Property InputRange() As Range(Of Double)
        Get
            Return Me._InputRange
        End Get
        Set(ByVal value As Range(Of Double))
        End Set
    End Property

    ''' <summary>
    ''' Returns the channel's own list, not a copy.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements Pribero.Channels.IIn.PossibleInputRanges
        Get
            Return Me._inputRangeList
        End Get
    End Property

#End Region

#Region "IChannel Members"

    Public ReadOnly Property DataRange() As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
        Get
            Return Me._DataRange
        End Get
    End Property

    Public Property Enabled() As Boolean Implements Pribero.Channels.IChannel.Enabled
        Get
            Return Me._Enabled
        End Get
        Set(ByVal value As Boolean)
            Me._Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements Pribero.Channels.IChannel.Number
        Get
            Return Me._Number
        End Get
    End Property

    Public Property OversamplingFactor() As Double
        Get
            Return Me._OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property OversamplingMethod() As Pribero.Channels.OversamplingMethod
        Get
            Return Me._AcquisitionMethod
        End Get
        Set(ByVal value As Pribero.Channels.OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property

    ''' <summary>
    ''' As in the digital channel, the device's _channelsEnabled is the channel count for
    ''' GetActualSampleRate, and the setter stores the request on the device for all its channels.
    ''' </summary>
    Public Property SampleRate() As Double Implements Pribero.Channels.IChannel.SampleRate
        Get
            Dim actualSR As Double
            actualSR = (CType(Me._Device, DI808)).GetActualSampleRate((CType(Me._Device, DI808))._SampleRatePerChannel, (CType(Me._Device, DI808))._channelsEnabled)
            Return actualSR
        End Get
        Set(ByVal value As Double)
            CType(Me._Device, DI808)._SampleRatePerChannel = value
        End Set
    End Property

#End Region

#Region "IThermocouple Members"

    ''' <summary>
    ''' Backing field for Type; the constructor assigns it directly and then again through the Type
    ''' setter.
    ''' </summary>
    Private _TCType As TCType
    ''' <summary>
    ''' Setting the type also sets the range, gain code, slope and offset. For J the slope is (1200
    ''' + 210) / 16384 ≈ 0.0861 per count and the offset is (1200 - 210) / 2 = 495. _TCType is
    ''' assigned first, so an unsupported type throws NotSupportedException after _TCType has
    ''' already changed, leaving the range untouched.
    ''' </summary>
    Public Property Type() As TCType Implements Pribero.Channels.IThermocouple.Type
        Get
            Return Me._TCType
        End Get
        Set(ByVal value As TCType)
            Me._TCType = value
            Me._InputRange = GetInputRange(value)
            ' For K, the slope is (1372 + 200) / 16384 ≈ 0.0959 per count and the offset is (1372
            ' - 200) / 2 = 586.
            _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
            _offset = (InputRange.Maximum + InputRange.Minimum) / 2
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Same classification as the voltage channel's CalculateAvailablePoints, called under the
    ''' device lock.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer
        'caclulate number of points to be read from the buffer
        Dim points As Integer
        Try
            If Me._previousWrapCount = Me._currentWrapCount Then
                points = Me._headIndex - Me._tailIndex
                If points < 0 Then
                    points = 0
                End If
                Return points
            ElseIf Me._previousWrapCount < (Me._currentWrapCount - 1) Then
                Return DEFAULT_DATA_BUFFER_SIZE
            ElseIf Me._previousWrapCount < Me._currentWrapCount Then
                If Me._headIndex >= Me._tailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                End If
                points = DEFAULT_DATA_BUFFER_SIZE - (Me._tailIndex - Me._headIndex)
                If points < 0 Then
                    points = 0
                End If
                Return points
            End If
            Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps each type to fixed limits and a gain code that does not follow _inputRangeList order: J
    ''' is entry 0 but code 2, and S has the same limits as R but code 6. Any other value throws
    ''' NotSupportedException before _gainIndex changes, so the previous code stays.
    ''' </summary>
    Private Function GetInputRange(ByVal value As TCType) As Range(Of Double)

        Dim result As New Range(Of Double)
        Select Case value

            Case TCType.J
                'For TCType J
                result.Maximum = 1200 'upper limit
                result.Minimum = -210 'lower limit
                Me._gainIndex = 2

            Case TCType.K
                'For TCType K
                result.Maximum = 1372 'upper limit
                result.Minimum = -200 'lower limit
                Me._gainIndex = 3

            Case TCType.T
                'For TCType T
                result.Maximum = 400 'upper limit
                result.Minimum = -200 'lower limit
                Me._gainIndex = 7


            Case TCType.B
                'For TCType B
                result.Maximum = 1820 'upper limit
                result.Minimum = 250 'lower limit
                Me._gainIndex = 0

            Case TCType.R
                'For TCType R
                result.Maximum = 1768 'upper limit
                result.Minimum = -50 'lower limit
                Me._gainIndex = 5

            Case TCType.E
                'For TCType E
                result.Maximum = 1000 'upper limit
                result.Minimum = -200 'lower limit
                Me._gainIndex = 1

            Case TCType.N
                'For TCType N
                result.Maximum = 1300 'upper limit
                result.Minimum = -200 'lower limit
                Me._gainIndex = 4

            Case TCType.S
                'For TCType S
                result.Maximum = 1768 'upper limit
                result.Minimum = -50 'lower limit
                Me._gainIndex = 6

            Case Else
                Throw New NotSupportedException

        End Select
        Return result
    End Function

End Class
#End Region

End Namespace
