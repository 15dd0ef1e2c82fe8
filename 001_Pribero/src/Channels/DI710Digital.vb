' A DI710 digital channel that holds 0..255 port values as raw counts, with a single fixed range
' and a slope of 1. Samples are read from a ring buffer that other code fills, using a head, a
' tail and wrap counters to tell how much is unread, with the device object as the lock. Setting a
' sample rate searches for the closest pair of clock dividers and writes them to the device, which
' all its channels share. Reading the rate recomputes it from those dividers.
Imports Pribero.Devices

Namespace Channels
    Public Class DI710Digital
        Implements IDigital, IIn, IOut
        ''' <summary>
        ''' Owning device; it is the lock for buffer reads and holds the shared clock dividers, the
        ''' base clock and the enabled-channel and storage counts.
        ''' </summary>
        Private _Device As DI710
        Private _Enabled As Boolean
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As Range(Of Double)
        Private _inputRangeList As New System.Collections.Generic.List(Of Range(Of Double))
        Private _DataRange As Range(Of Double)
        Private _DesiredInputRange As Range(Of Double)
        Private _Slope As Double
        Private _Offset As Double
        ''' <summary>
        ''' Ring buffer of DEFAULT_DATA_BUFFER_SIZE samples with head, tail and wrap counts that
        ''' work as in the analog channel. Other code in the assembly fills it; this class only
        ''' moves the tail.
        ''' </summary>
        Friend _ChannelBuffer() As Short
        Friend _ChannelNumber As Integer
        Friend _HeadIndex As Integer = 0
        Friend _TailIndex As Integer = 0
        Friend _CurrentWrapCount As Integer = 0
        Friend _PreviousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _sampleRate As Double = 0

        Public Sub New(ByVal device As IDevice)
            _Device = CType(device, DI710)
            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1
            _InputRange = New Range(Of Double)
            With _InputRange
                ' A single 0..255 range, one byte of port state, is both the input range and the
                ' sole entry in the possible-range list.
                .Maximum = 255
                .Minimum = 0
            End With
            'The next step is to add this input range to the list of possible input ranges.
            _inputRangeList.Add(_InputRange)
            _DataRange = New Range(Of Double)
            With _DataRange
                .Maximum = 255
                .Minimum = 0
            End With
            ' A slope of 1 and an offset of 0 leave samples as raw port values.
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
        Public Property InputRange() As Range(Of Double)
            Get

                Return _InputRange
            End Get
            Set(ByVal Value As Range(Of Double))
                'DI710 has only one input range with no setting needed. 
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
            End Get
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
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
            Set(ByVal Value As Double)
                _OverSamplingFactor = Value
            End Set
        End Property

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal Value As OversamplingMethod)
                _AcquisitionMethod = OversamplingMethod.LastPoint
            End Set
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Uses the same formula as the analog channel, and reads the same device dividers,
                ' so every channel of a device reports one rate.
                _sampleRate = (_Device._BaseClockFrequency) / (((_Device._ClockDivider(0)) + 1) * ((_Device._channelsEnabled + _Device._StorageEnabled) + _Device._ClockDivider(1)))
                Return _sampleRate
            End Get
            Set(ByVal Value As Double)
                ' The result code is dropped, so a negative rate or zero enabled channels leaves
                ' the dividers as they were.
                DeriveClockDividers(Value)
            End Set
        End Property

        'DI710 Digital channels always read IO state.
        Public Property Direction() As IODirection Implements IDigital.Direction
            Get
            End Get
            Set(Value As IODirection)

            End Set

        End Property
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                'DI710 is always passively acquiring so always check for newly acquired
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property

        ''' <summary>
        ''' Copies size samples into buffer from offset, polling until all have arrived. It returns
        ''' size, or -1 when Array.Copy throws, for example on a buffer that is too short or an
        ''' element type that a Short cannot widen to.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Try
                Dim s As Integer = size
                Dim n As Integer = 0
                Dim avail As Integer = 0
                Dim firstPart As Integer = 0
                Dim secondPart As Integer = 0
                Dim bufferOffset As Integer = offset

                While (s > 0)
                    SyncLock _Device
                        ' Availability is checked under the lock, then the lock is released before
                        ' the copy; the head only advances in between, so the count stays valid.
                        avail = CalculateAvailablePoints()
                    End SyncLock
                    If avail < 0 Then
                        ' Inconsistent wrap state, poll again
                    ElseIf avail = 0 Then
                        ' Nothing new yet, poll again
                    Else
                        SyncLock _Device
                            If avail > s Then n = s Else n = avail
                            ' The copy crosses the end of the ring and is split in two. With N
                            ' slots, the tail at N - 2 and n = 6, two samples come from the end
                            ' and four from the start, and the tail lands at 4.
                            If (_TailIndex + n) > DEFAULT_DATA_BUFFER_SIZE Then
                                firstPart = DEFAULT_DATA_BUFFER_SIZE - _TailIndex
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, firstPart)
                                bufferOffset += firstPart
                                secondPart = n - firstPart
                                Array.Copy(_ChannelBuffer, 0, buffer, bufferOffset, secondPart)
                                bufferOffset += secondPart
                                _TailIndex = n - firstPart
                                ' After wrapping, the tail is on the head's pass, so the wrap
                                ' counts are made equal.
                                Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            ElseIf (_TailIndex + n) = DEFAULT_DATA_BUFFER_SIZE Then
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, n)
                                bufferOffset += n
                                ' The copy ends on the last slot, so the tail wraps to 0 and joins
                                ' the head's pass.
                                _TailIndex = 0
                                Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                            Else
                                Array.Copy(_ChannelBuffer, _TailIndex, buffer, bufferOffset, n)
                                bufferOffset += n
                                _TailIndex += n
                                ' The tail takes the head's cycle when the head is past it, and
                                ' the cycle before otherwise.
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

                ' Gives the tail's position in the device's interleaved data: tail 30 with three
                ' channels enabled gives 90.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                Return size
            Catch ex As Exception
                Return -1  'this error means that a temp buffer must be created large enough to
                '           read all requested data, should not happen though!!!
            End Try
        End Function

#Region "  SetData  DOMMLIST  "
        Public Function SetData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData
        End Function
#End Region

#Region " DeriveClockDividers  DOMMLIST  "
        ''' <summary>
        ''' Same search as the analog channel: for each divider 0 candidate (mjdiv) it rounds
        ''' divider 1 (ddiv) to fit base / rate / (mjdiv + 1) - (channels + storage), clamped to
        ''' 0..32767, and keeps the pair with the achieved rate closest to the request. It stops
        ''' early on an exact match.
        ''' </summary>
        Private Function DeriveClockDividers(ByVal desiredRate As Double) As Integer
            Try
                ' Rate 0 passes this check, but the division gives infinity, CInt throws, and the
                ' catch returns -1.
                If (desiredRate < 0) Or (_Device._channelsEnabled < 1) Then Return -1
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
                fdivtemp1 = _Device._BaseClockFrequency / desiredRate / (_Device._channelsEnabled + _Device._StorageEnabled + ddiv) - 1
                'PGH or below 13 in mjdiv: search from 0, otherwise from 13
                If _Device._PGHFlag Or fdivtemp1 < 13 Then
                    mjdiv = 0
                    Do While mjdiv < 256
                        ' With base 1,000,000, 1000 Hz, four channels and mjdiv 0, ddiv is 1000 -
                        ' 4 = 996, which gives exactly 1000 Hz and ends the search at once.
                        ddiv = CInt(Math.Round(_Device._BaseClockFrequency / desiredRate / (mjdiv + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                        If ddiv > 32767 Then ddiv = 32767
                        If ddiv < 0 Then ddiv = 0
                        maxdiv = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + ddiv) * (mjdiv + 1)))
                        fdivtemp2 = Math.Abs(maxdiv - desiredRate)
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
                    Do While mjdiv < 256
                        ddiv = CInt(Math.Round(_Device._BaseClockFrequency / desiredRate / (mjdiv + 1) - (_Device._channelsEnabled + _Device._StorageEnabled)))
                        If ddiv > 32767 Then ddiv = 32767
                        If ddiv < 0 Then ddiv = 0
                        maxdiv = (_Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + ddiv) * (mjdiv + 1)))
                        'maxdiv is the achievable rate and fdivtemp2 its difference from the requested one
                        fdivtemp2 = Math.Abs(maxdiv - desiredRate)
                        ' Only a strictly closer rate replaces the best so far, so the smallest
                        ' mjdiv wins a tie.
                        If fdivtemp2 < fdivtemp0 Then
                            fdivtemp0 = fdivtemp2
                            bcdiv = ddiv
                            cdiv = mjdiv
                        End If
                        If fdivtemp0 = 0 Then Exit Do
                        mjdiv += 1
                    Loop
                End If
                ' Unlike the analog channel, the achieved rate is not stored in the device's
                ' _SampleRate; only the dividers change, and the SampleRate getter derives the
                ' rate from them.
                _Device._ClockDivider(0) = cdiv
                _Device._ClockDivider(1) = bcdiv
                'divisors are good, whether computed or not
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Unread sample count: head minus tail when both are on the same pass (head 80, tail 20
        ''' gives 60). With the tail one pass behind it is N minus the gap (tail 90, head 10 gives N
        ''' - 80), or the whole buffer once the head has reached the tail. A tail more than one pass
        ''' behind also reports N.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Dim tailWrapCount As Integer
            tailWrapCount = _PreviousWrapCount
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
                Return DEFAULT_DATA_BUFFER_SIZE

            End If
            If tailWrapCount < _CurrentWrapCount Then
                If _HeadIndex >= _TailIndex Then
                    Return DEFAULT_DATA_BUFFER_SIZE
                Else
                    Return DEFAULT_DATA_BUFFER_SIZE - (_TailIndex - _HeadIndex)
                End If
            End If
            ' Only reached when the tail's wrap count is ahead of the head's; GetData polls again
            ' on a negative result.
            Return -1
        End Function
    End Class
End Namespace
