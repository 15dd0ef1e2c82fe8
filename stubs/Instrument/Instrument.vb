' A stand-in for a PRIBERO instrument, not the instrument: it plays one model's side of the wire
' on its standard input and output, so that socat can put it behind a pseudo-terminal (the
' USB-serial models) or a TCP port on 127.0.0.1 (the TCP models). It is written from what the
' drivers in 001_Pribero/src/Devices send and expect. It answers their commands, keeps what they
' write to flash, and after the start command streams scans that encode the counts given on its
' command line, in the model's wire format, until the stop command.
'
'   Instrument MODEL SERIAL [COUNT ...]
'
' The counts are the values the driver should decode, one per scan-list entry; more counts than
' entries make several scans, which repeat.
Imports System.IO
Imports System.Text
Imports System.Threading

Module Instrument

    Private _Input As Stream
    Private _Output As Stream
    Private ReadOnly _OutputLock As New Object
    Private _Model As String
    Private _Serial As String
    Private _Counts As New List(Of Integer)
    Private ReadOnly _Flash As New Dictionary(Of Integer, Byte)
    Private _FlashBase As Integer
    ''' <summary>
    ''' The scan list, in the order the driver set it up: True for a digital entry.
    ''' </summary>
    Private ReadOnly _ScanList As New SortedDictionary(Of Integer, Boolean)
    Private _DigitalListed As Boolean
    Private _Streaming As Thread
    Private _Running As Boolean

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Instrument MODEL SERIAL [COUNT ...]")
            Return 2
        End If
        _Model = args(0).ToUpperInvariant
        _Serial = args(1)
        For index As Integer = 2 To args.Length - 1
            _Counts.Add(Integer.Parse(args(index)))
        Next
        If _Counts.Count = 0 Then _Counts.Add(0)
        _Input = Console.OpenStandardInput()
        _Output = Console.OpenStandardOutput()
        Select Case _Model
            Case "DI-245"
                ServeTextFamily()
            Case Else
                Console.Error.WriteLine("unknown model " & args(0))
                Return 2
        End Select
        StopStreaming()
        Return 0
    End Function

#Region "Wire"

    ''' <summary>
    ''' The next byte from the driver, or -1 at the end of input.
    ''' </summary>
    Private Function ReadByte() As Integer
        Return _Input.ReadByte()
    End Function

    Private Sub Send(ByVal data() As Byte)
        SyncLock _OutputLock
            _Output.Write(data, 0, data.Length)
            _Output.Flush()
        End SyncLock
    End Sub

    Private Sub Send(ByVal text As String)
        Send(Encoding.ASCII.GetBytes(text))
    End Sub

    ''' <summary>
    ''' The serial number as the eight characters the drivers take after "N0".
    ''' </summary>
    Private Function SerialText() As String
        Return _Serial.PadRight(8).Substring(0, 8)
    End Function

    ''' <summary>
    ''' The count for entry slot of scan number scan.
    ''' </summary>
    Private Function CountAt(ByVal scan As Long, ByVal slot As Integer, ByVal width As Integer) As Integer
        Return _Counts(CInt((scan * width + slot) Mod _Counts.Count))
    End Function

    ''' <summary>
    ''' Streams scans made by encodeScan until StopStreaming, a few at a time.
    ''' </summary>
    Private Sub StartStreaming(ByVal encodeScan As Func(Of Long, Byte()))
        StopStreaming()
        _Running = True
        _Streaming = New Thread(
            Sub()
                Dim scan As Long = 0
                While _Running
                    Dim batch As New List(Of Byte)
                    For index As Integer = 1 To 10
                        batch.AddRange(encodeScan(scan))
                        scan += 1
                    Next
                    Send(batch.ToArray)
                    Thread.Sleep(20)
                End While
            End Sub)
        _Streaming.IsBackground = True
        _Streaming.Start()
    End Sub

    Private Sub StopStreaming()
        _Running = False
        If _Streaming IsNot Nothing Then _Streaming.Join()
        _Streaming = Nothing
    End Sub

#End Region

#Region "DI-245"

    ''' <summary>
    ''' Commands are text ended by a carriage return, or a NUL and two characters.
    ''' </summary>
    Private Sub ServeTextFamily()
        Dim line As New StringBuilder
        Do
            Dim value As Integer = ReadByte()
            If value < 0 Then Return
            If value = 0 Then
                Dim first As Integer = ReadByte()
                Dim second As Integer = ReadByte()
                If second < 0 Then Return
                BinaryCommand(ChrW(first) & ChrW(second))
            ElseIf value = 13 Then
                TextCommand(line.ToString.Trim)
                line.Clear()
            Else
                line.Append(ChrW(value))
            End If
        Loop
    End Sub

    Private Sub BinaryCommand(ByVal command As String)
        Select Case command
            Case "N0"
                Send("N0" & SerialText() & "00" & vbCr)
            Case "A9"
                Dim description As New StringBuilder
                For index As Integer = 0 To 15
                    Dim value As Byte = 32
                    _Flash.TryGetValue(1024 + index, value)
                    description.Append(ChrW(value))
                Next
                Send("A9" & description.ToString & vbCr)
            Case "S1"
                StopStreaming()
                Send("S1")
                Dim entries As New List(Of Boolean)(_ScanList.Values)
                If _DigitalListed Then entries.Add(True)
                StartStreaming(Function(scan) EncodeTextFamilyScan(scan, entries))
            Case "S0"
                StopStreaming()
        End Select
    End Sub

    Private Sub TextCommand(ByVal command As String)
        Dim words() As String = command.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Select Case words(0)
            Case "xrate"
                _ScanList.Clear()
                _DigitalListed = False
            Case "chn"
                _ScanList(CInt(words(1))) = False
            Case "dchn"
                _DigitalListed = (words(1) <> "0")
            Case "ewrite"
                Dim address As Integer = CInt(words(1))
                Dim data As Integer = CInt(words(2))
                If address = -1 Then
                    _FlashBase = data
                Else
                    _Flash(_FlashBase + address) = CByte(data)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Two bytes a sample. An analog count c is sent as the 14-bit value c + 8192: bits 0 to 6 in
    ''' bits 1 to 7 of the first byte, bits 7 to 13 in bits 1 to 7 of the second. A digital entry
    ''' sends its bit 0 in bit 7 of the first byte and its bit 1 in bit 1 of the second. Bit 0 of
    ''' the first byte is clear on the first sample of a scan and set on the others.
    ''' </summary>
    Private Function EncodeTextFamilyScan(ByVal scan As Long, ByVal entries As List(Of Boolean)) As Byte()
        Dim bytes(entries.Count * 2 - 1) As Byte
        For slot As Integer = 0 To entries.Count - 1
            Dim count As Integer = CountAt(scan, slot, entries.Count)
            Dim sync As Integer = If(slot = 0, 0, 1)
            If entries(slot) Then
                bytes(slot * 2) = CByte(((count And 1) << 7) Or sync)
                bytes(slot * 2 + 1) = CByte(count And 2)
            Else
                Dim raw As Integer = (count + 8192) And &H3FFF
                bytes(slot * 2) = CByte(((raw And 127) << 1) Or sync)
                bytes(slot * 2 + 1) = CByte(((raw >> 7) And 127) << 1)
            End If
        Next
        Return bytes
    End Function

#End Region

End Module
