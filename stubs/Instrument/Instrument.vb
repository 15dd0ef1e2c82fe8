' A stand-in for a PRIBERO instrument, not the instrument: it plays one model's side of the wire
' on its standard input and output, so that socat can put it behind a pseudo-terminal (the
' USB-serial models) or a TCP port on 127.0.0.1 (the TCP models). It is written from what the
' drivers in 001_Pribero/src/Devices send and expect. It answers their commands, keeps what they
' write to flash, and after the start command streams scans that encode the counts given on its
' command line, in the model's wire format, until the stop command.
'
'   Instrument MODEL SERIAL [cal=HHHH] [COUNT ...]
'   Instrument respond ADDRESS=HARDWARE-ADDRESS ...
'
' The counts are the values the driver should decode (before the DI-710 family's calibration),
' one per scan-list entry; more counts than entries make several scans, which repeat. cal=HHHH is
' the calibration word the DI-710 family reads from its memory (default 8000, a factor of 1).
' With respond it answers Ethernet discovery for the instruments at those loopback addresses.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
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
    ''' The word every calibration address holds (cal=HHHH on the command line), low byte first,
    ''' and the address the last E command chose.
    ''' </summary>
    Private _Calibration As Integer = &H8000
    Private _Address As Integer
    ''' <summary>
    ''' The scan list by position, as the driver set it up, and the digital inputs it listed apart.
    ''' </summary>
    Private ReadOnly _ScanList As New SortedDictionary(Of Integer, SampleKind)
    Private ReadOnly _DigitalList As New SortedDictionary(Of Integer, Boolean)
    Private _Streaming As Thread
    Private _Running As Boolean

    Function Main(ByVal args() As String) As Integer
        If args.Length > 1 AndAlso args(0) = "respond" Then Return Respond(args.Skip(1).ToArray)
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Instrument MODEL SERIAL [cal=HHHH] [COUNT ...]")
            Return 2
        End If
        _Model = args(0).ToUpperInvariant
        _Serial = args(1)
        For index As Integer = 2 To args.Length - 1
            If args(index).StartsWith("cal=") Then
                _Calibration = Convert.ToInt32(args(index).Substring(4), 16)
            Else
                _Counts.Add(Integer.Parse(args(index)))
            End If
        Next
        If _Counts.Count = 0 Then _Counts.Add(0)
        _Input = Console.OpenStandardInput()
        _Output = Console.OpenStandardOutput()
        Select Case _Model
            Case "DI-145", "DI-149", "DI-155", "DI-245", "DI-808"
                ServeTextFamily()
            Case "DI-710", "DI-161", "DI-718", "DI-718BX"
                ServeNulFamily()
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
    ''' Streams scans made by encodeScan until StopStreaming, ten a second whatever rate the
    ''' driver set, so that a window showing each scan keeps up.
    ''' </summary>
    Private Sub StartStreaming(ByVal encodeScan As Func(Of Long, Byte()))
        StopStreaming()
        _Running = True
        _Streaming = New Thread(
            Sub()
                Dim scan As Long = 0
                While _Running
                    Send(encodeScan(scan))
                    scan += 1
                    Thread.Sleep(100)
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

#Region "Samples"

    ''' <summary>
    ''' How a count travels: 12 or 14 bits centred on zero, 14 bits unsigned, or digital bits.
    ''' </summary>
    Private Enum SampleKind
        Analog12
        Analog14
        Unsigned14
        Inverted14
        Digital
    End Enum

    ''' <summary>
    ''' Two bytes a sample, whose bit 0 of the first byte is clear on the first sample of a scan
    ''' and set on the others. A 14-bit value has bits 0 to 6 in bits 1 to 7 of the first byte
    ''' and bits 7 to 13 in bits 1 to 7 of the second; a 12-bit value has bits 0 to 4 in bits 3
    ''' to 7 of the first and bits 5 to 11 in bits 1 to 7 of the second. A digital sample has
    ''' bit 0 in bit 7 of the first byte and its other bits in place in the second.
    ''' </summary>
    Private Function EncodeSample(ByVal kind As SampleKind, ByVal count As Integer, ByVal first As Boolean) As Byte()
        Dim sync As Integer = If(first, 0, 1)
        Dim raw As Integer
        Select Case kind
            Case SampleKind.Analog12
                raw = (count + 2048) And &HFFF
                Return New Byte() {CByte(((raw And 31) << 3) Or sync), CByte(((raw >> 5) And 127) << 1)}
            Case SampleKind.Digital
                Return New Byte() {CByte(((count And 1) << 7) Or sync), CByte(count And &HFE)}
            Case SampleKind.Analog14
                raw = (count + 8192) And &H3FFF
            Case SampleKind.Inverted14
                raw = (8192 - count) And &H3FFF
            Case Else
                raw = count And &H3FFF
        End Select
        Return New Byte() {CByte(((raw And 127) << 1) Or sync), CByte(((raw >> 7) And 127) << 1)}
    End Function

    ''' <summary>
    ''' Streams the listed entries, then the listed digital inputs, in that order.
    ''' </summary>
    Private Sub StreamScanList()
        Dim entries As New List(Of SampleKind)(_ScanList.Values)
        For Each listed As Boolean In _DigitalList.Values
            If listed Then entries.Add(SampleKind.Digital)
        Next
        StartStreaming(
            Function(scan)
                Dim bytes As New List(Of Byte)
                For slot As Integer = 0 To entries.Count - 1
                    bytes.AddRange(EncodeSample(entries(slot), CountAt(scan, slot, entries.Count), slot = 0))
                Next
                Return bytes.ToArray
            End Function)
    End Sub

#End Region

#Region "DI-145, DI-149, DI-155, DI-245 and DI-808"

    ''' <summary>
    ''' Commands are text ended by a carriage return, or a NUL and two characters. All but the
    ''' DI-245 echo each text command with its carriage return.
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
                If _Model <> "DI-245" Then Send(line.ToString & vbCr)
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
                If _Model = "DI-808" Then
                    Send("N0 " & SerialText() & vbCr)
                Else
                    Send("N0" & SerialText() & "00" & vbCr)
                End If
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
                StreamScanList()
            Case "S0"
                StopStreaming()
        End Select
    End Sub

    Private Sub TextCommand(ByVal command As String)
        Dim words() As String = command.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Select Case words(0)
            Case "start"
                StreamScanList()
            Case "info"
                Send(SerialText() & "00" & vbCr)
            Case "slist"
                If CInt(words(1)) = 0 Then _ScanList.Clear()
                _ScanList(CInt(words(1))) = SlistKind(CInt(words(2)) And 255)
            Case "xrate"
                _ScanList.Clear()
                _DigitalList.Clear()
            Case "chn"
                _ScanList(CInt(words(1))) = SampleKind.Analog14
            Case "dchn"
                If words.Length = 2 Then
                    _DigitalList(0) = (words(1) <> "0")
                Else
                    _DigitalList(CInt(words(1))) = (words(2) = "0")
                End If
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
    ''' The kind of an slist entry from its input number: 8 is the digital input, 9 and 10 the
    ''' frequency and counter inputs, the rest analog (12 bits but on the DI-155).
    ''' </summary>
    Private Function SlistKind(ByVal input As Integer) As SampleKind
        Select Case input
            Case 8
                Return SampleKind.Digital
            Case 9, 10
                Return SampleKind.Unsigned14
            Case Else
                Return If(_Model = "DI-155", SampleKind.Analog14, SampleKind.Analog12)
        End Select
    End Function

#End Region

#Region "DI-710, DI-161, DI-718 and DI-718Bx"

    ''' <summary>
    ''' Commands are a NUL, a letter and a fixed number of characters, with no terminator; the
    ''' scan list (L) runs to the next NUL. Bytes outside a command are skipped. Each command is
    ''' answered with its own letter and characters, the queries with their data after them.
    ''' </summary>
    Private Sub ServeNulFamily()
        Do
            Dim value As Integer = ReadByte()
            If value < 0 Then Return
            If value <> 0 Then Continue Do
            Do
                value = ReadByte()
            Loop While value = 0
            If value < 0 Then Return
            Dim letter As Char = ChrW(value)
            Select Case letter
                Case "N"c
                    ReadText(1)
                    Send("N0" & SerialText() & "00")
                Case "A"c
                    Dim query As String = ReadText(1)
                    If ModelCode() = "" Then
                    ElseIf query = "0" Then
                        Send("A0PRIBERO")
                    Else
                        Send("A1" & ModelCode())
                    End If
                Case "E"c
                    Dim address As String = ReadText(4)
                    _Address = Convert.ToInt32(address, 16)
                    Send("E" & address)
                Case "Y"c
                    Dim count As String = ReadText(4)
                    Dim words As New List(Of String)
                    For index As Integer = 0 To Convert.ToInt32(count, 16) - 1
                        words.Add(((_Calibration >> (8 * ((_Address + index) Mod 2))) And 255).ToString("X2"))
                    Next
                    Send("Y" & count & " " & String.Join(" ", words))
                Case "L"c
                    Dim list As New StringBuilder
                    Do
                        value = ReadByte()
                        If value <= 0 Then Exit Do
                        list.Append(ChrW(value))
                    Loop
                    Send("L" & list.ToString)
                    _ScanList.Clear()
                    For index As Integer = 2 To list.Length - 4 Step 4
                        Dim element As String = list.ToString(index, 4)
                        _ScanList(_ScanList.Count) = If(element = "F010", SampleKind.Digital, SampleKind.Inverted14)
                    Next
                Case "C"c, "X"c
                    Send(letter & ReadText(2))
                Case "M"c
                    Send(letter & ReadText(4))
                Case "S"c
                    ReadText(1)
                    StopStreaming()
                    Send("S1")
                    StreamScanList()
                Case "T"c
                    ReadText(1)
                    StopStreaming()
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' The next count characters from the driver.
    ''' </summary>
    Private Function ReadText(ByVal count As Integer) As String
        Dim text As New StringBuilder
        For index As Integer = 1 To count
            Dim value As Integer = ReadByte()
            If value < 0 Then Exit For
            text.Append(ChrW(value))
        Next
        Return text.ToString
    End Function

    ''' <summary>
    ''' The model code the identification query (A1) answers with; the DI-161 is not identified
    ''' that way and does not answer.
    ''' </summary>
    Private Function ModelCode() As String
        Select Case _Model
            Case "DI-718"
                Return "0718"
            Case "DI-718BX"
                Return "0719"
            Case "DI-710"
                Return "0710"
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "Discovery"

    ''' <summary>
    ''' Answers Ethernet discovery for the instruments given as ADDRESS=HARDWARE-ADDRESS: each
    ''' request (00 00 00 F6) on 127.0.0.1:30718 gets, from each instrument's own address and a port
    ''' of its own, 00 00 00 F7, 20 bytes and the six bytes of that instrument's hardware address.
    ''' </summary>
    Private Function Respond(ByVal instruments() As String) As Integer
        Dim listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 30718))
        Do
            Dim requester As New IPEndPoint(IPAddress.Any, 0)
            Dim request() As Byte = listener.Receive(requester)
            If request.Length < 4 OrElse request(3) <> &HF6 Then Continue Do
            For Each instrument As String In instruments
                Dim parts() As String = instrument.Split("="c)
                Dim reply(29) As Byte
                reply(3) = &HF7
                Dim hardware() As String = parts(1).Split(":"c)
                For index As Integer = 0 To 5
                    reply(24 + index) = Convert.ToByte(hardware(index), 16)
                Next
                Using sender As New UdpClient(New IPEndPoint(IPAddress.Parse(parts(0)), 0))
                    sender.Send(reply, reply.Length, requester)
                End Using
                Thread.Sleep(200)
            Next
        Loop
    End Function

#End Region

End Module
