' A stand-in for System.IO.Ports.SerialPort under Mono, not the real class. Mono's SerialPort
' cannot take the ReceivedBytesThreshold the library sets, never raises DataReceived and cannot
' open a pseudo-terminal. Pribero.vbproj compiles this file into the net48 build made off Windows
' only, where this class in the Connections namespace wins over Imports System.IO.Ports. It opens
' PortName as a file (such as socat's link to the instrument stand-in's pseudo-terminal), reads what
' arrives on a background thread into a buffer and raises DataReceived after each read. A
' pseudo-terminal has no line settings, so BaudRate, Handshake and the like are only kept as set.
' It has only the members the library calls.
Imports System.Text
Imports System.Threading

Namespace Connections
    Public Class SerialPort

#Region "Declarations"

        Private ReadOnly _Received As New List(Of Byte)
        Private _Reader As FileStream
        Private _Writer As FileStream
        Private _Reading As Thread

#End Region

#Region "Properties"

        Public Property PortName As String
        Public Property BaudRate As Integer = 9600
        Public Property Handshake As Ports.Handshake
        ''' <summary>
        ''' Milliseconds Read waits for a first byte; -1 waits forever.
        ''' </summary>
        Public Property ReadTimeout As Integer = -1
        Public Property WriteTimeout As Integer = -1
        Public Property NewLine As String = vbLf
        Public Property ReceivedBytesThreshold As Integer = 1

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _Writer IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock _Received
                    Return _Received.Count
                End SyncLock
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Opens PortName unbuffered, one stream to read and one to write, and starts reading.
        ''' </summary>
        Public Sub Open()
            _Reader = New FileStream(PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            _Writer = New FileStream(PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            _Reading = New Thread(AddressOf ReadLoop)
            _Reading.IsBackground = True
            _Reading.Start()
        End Sub

        ''' <summary>
        ''' Ends the reading thread (Mono's abort ends a read that is waiting) and closes the port.
        ''' </summary>
        Public Sub Close()
            If _Writer Is Nothing Then Return
            _Reading.Abort()
            _Reading.Join()
            _Writer.Dispose()
            _Reader.Dispose()
            _Writer = Nothing
            _Reader = Nothing
            DiscardInBuffer()
        End Sub

        ''' <summary>
        ''' Moves up to count received bytes into buffer; waits ReadTimeout for the first one and
        ''' throws TimeoutException when none comes.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Dim watch As Stopwatch = Stopwatch.StartNew()
            SyncLock _Received
                While _Received.Count = 0
                    Dim wait As Integer = If(ReadTimeout < 0, Timeout.Infinite, CInt(Math.Max(0, ReadTimeout - watch.ElapsedMilliseconds)))
                    If Not Monitor.Wait(_Received, wait) AndAlso _Received.Count = 0 Then Throw New TimeoutException
                End While
                count = Math.Min(count, _Received.Count)
                _Received.CopyTo(0, buffer, offset, count)
                _Received.RemoveRange(0, count)
                Return count
            End SyncLock
        End Function

        ''' <summary>
        ''' Every byte received so far, as ASCII.
        ''' </summary>
        Public Function ReadExisting() As String
            SyncLock _Received
                Dim text As String = Encoding.ASCII.GetString(_Received.ToArray)
                _Received.Clear()
                Return text
            End SyncLock
        End Function

        Public Sub DiscardInBuffer()
            SyncLock _Received
                _Received.Clear()
            End SyncLock
        End Sub

        Public Sub Write(ByVal text As String)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
            Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            _Writer.Write(buffer, offset, count)
            _Writer.Flush()
        End Sub

        Private Sub ReadLoop()
            Dim chunk(4095) As Byte
            Try
                Do
                    Dim count As Integer = _Reader.Read(chunk, 0, chunk.Length)
                    If count <= 0 Then Return
                    SyncLock _Received
                        _Received.AddRange(chunk.Take(count))
                        Monitor.PulseAll(_Received)
                    End SyncLock
                    ThreadPool.QueueUserWorkItem(Sub(state) RaiseEvent DataReceived(Me, EventArgs.Empty))
                Loop
            Catch ex As Exception
                ' Close ended the thread, or the other end went away.
            End Try
        End Sub

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised on a thread-pool thread after each read that brought bytes.
        ''' </summary>
        Public Event DataReceived As EventHandler

#End Region

    End Class
End Namespace
