' Carries byte traffic to a networked device over one TcpClient and takes the model name from the
' device type given to the constructor. Connect retries the connection, opens the NetworkStream
' that Read and Write use, and then starts a BackgroundWorker. That worker polls the socket's
' Available count and raises NewData whenever the count changes. Read stores the count left after
' each read in _previousAvailable, which it shares with the worker, so consuming data does not
' itself look like new data. Disconnect closes the stream, swaps in a fresh client and cancels the
' worker, so Connect, I/O and Disconnect can be repeated in that order; connection steps and each
' Read and Write call are appended to text logs in the working directory.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Pribero.Devices

Namespace Connections
    Public Class TCPConnection
        Implements IConnection, IConnectionIO

#Region "Declarations"

#Region "Private"

        ''' <summary>
        ''' Connect, Read, Available and the worker all use whatever client this currently holds;
        ''' RenewSocket replaces it, so a reference taken before Disconnect points to a closed
        ''' client.
        ''' </summary>
        Protected Friend WithEvents _TCPSocket As TcpClient
        Private _IPAddress As String = ""
        Private _MACAddress As String = ""
        Private _Port As Integer
        Private _IsConnected As Boolean
        Private _availableData As Integer
        Private networkStream As NetworkStream
        ''' <summary>
        ''' Milliseconds Connect waits on each attempt; the ReadTimeout setter stores the caller's
        ''' value here, undoubled.
        ''' </summary>
        Private _ReadTimeout As Integer = 10000
        Private _WriteTimeout As Integer
        Private _ConnectTimeList As New List(Of Long)

        Private _Manufacturer As String
        Private _Model As String
        Private _ModelType As Type
        Private _Series As String
        Friend _SerialNumber As String
        Private WithEvents _backgroundWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' Written both by Read on the caller's thread and by the worker on its own thread;
        ''' starting at 0 means the first bytes to arrive raise NewData.
        ''' </summary>
        Private _previousAvailable As Integer = 0

#End Region

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Hidden so that every connection is built with a model type, which fixes its model and
        ''' series names.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Sub New(ByVal model As Type)
            _TCPSocket = New TcpClient
            ' Both socket timeouts start at 10000 ms, the same as the default in _ReadTimeout.
            _TCPSocket.SendTimeout = 10000
            _TCPSocket.ReceiveTimeout = 10000

            _IsConnected = False
            _availableData = 0

            _ModelType = model
            _Manufacturer = Constants.Manufacturer
            _backgroundWorker.WorkerSupportsCancellation = True

            ' The match is exact Type equality, so a subclass of a listed type, like any unlisted
            ' type, throws NotSupportedException.
            Select Case _ModelType
                Case GetType(DI710)
                    _Model = "DI-710"
                    _Series = "DI-710"
                Case GetType(DI718)
                    _Model = "DI-718"
                    _Series = "DI-718"
                Case GetType(DI718Bx)
                    _Model = "DI-718Bx"
                    _Series = "DI-718Bx"
                Case GetType(DI161)
                    _Model = "DI-161"
                    _Series = "DI-161"
                Case Else
                    Throw New NotSupportedException
            End Select

        End Sub

#End Region

#Region "Properties"

        Public Property IPAddress() As String
            Get
                Return _IPAddress
            End Get
            Set(ByVal value As String)
                _IPAddress = value
            End Set
        End Property

        Public Property MACAddress() As String
            Get
                Return _MACAddress
            End Get
            Set(ByVal value As String)
                _MACAddress = value
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return _Port
            End Get
            Set(ByVal value As Integer)
                _Port = value
            End Set
        End Property


        ''' <summary>
        ''' The setter keeps the caller's value in _WriteTimeout but gives the socket twice that,
        ''' and the getter reads the socket, so setting 5000 reads back 10000.
        ''' </summary>
        Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
            Get
                Return _TCPSocket.SendTimeout
            End Get
            Set(ByVal value As Integer)
                _WriteTimeout = value
                _TCPSocket.SendTimeout = value * 2
            End Set
        End Property


        ''' <summary>
        ''' Uses the same doubling: setting 3000 gives a 6000 ms ReceiveTimeout and reads back 6000,
        ''' while Connect waits the undoubled 3000 ms per attempt.
        ''' </summary>
        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                Return _TCPSocket.ReceiveTimeout
            End Get
            Set(ByVal value As Integer)
                _ReadTimeout = value
                _TCPSocket.ReceiveTimeout = value * 2
            End Set
        End Property

        Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
            Get
                Return _IsConnected
            End Get
        End Property

        Public ReadOnly Property Manufacturer() As String Implements IConnection.Manufacturer
            Get
                Return _Manufacturer
            End Get
        End Property

        Public ReadOnly Property Model() As String Implements IConnection.Model
            Get
                Return _Model
            End Get
        End Property

        Public ReadOnly Property ModelType() As System.Type Implements IConnection.ModelType
            Get
                Return _ModelType
            End Get
        End Property

        Public ReadOnly Property Series() As String Implements IConnection.Series
            Get
                Return _Series
            End Get
        End Property

        ''' <summary>
        ''' Queries the socket on every get rather than returning the cached value, so the count
        ''' includes bytes that arrived since the last NewData.
        ''' </summary>
        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                _availableData = _TCPSocket.Available
                Return _availableData
            End Get
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Makes up to five attempts and does not throw when they all fail; afterwards IsConnected
        ''' is False. Each attempt waits _ReadTimeout ms, 10000 until ReadTimeout is set, and an
        ''' attempt that has not connected by then is given up with its client. Both log files are
        ''' appended in the current working directory.
        ''' </summary>
        Public Sub Connect() Implements IConnection.Connect
            Dim connected As Boolean = False
            Dim ctr As Integer = 0

            Dim sw As New Stopwatch
            sw.Restart()
            ' Stops at the first attempt whose client reports Connected, or after the fifth
            ' attempt; ctr counts attempts and appears in each log line.
            While Not connected And ctr < 5
                Try
                    ctr = ctr + 1
                    Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                        outfile.WriteLine(Now.ToString() + "  Connect")
                    End Using
                    ' A client that is already connected skips the connection attempt and goes
                    ' straight to fetching the stream.
                    If Not _TCPSocket.Connected Then

                        Dim iAsyncResult As IAsyncResult = _TCPSocket.BeginConnect(_IPAddress, _Port, Nothing, Nothing)
                        Dim waithandle As WaitHandle = iAsyncResult.AsyncWaitHandle
                        Try
                            ' A timed-out attempt leaves its BeginConnect pending, so the client
                            ' is replaced rather than reused for the next attempt.
                            If Not waithandle.WaitOne(_ReadTimeout, False) Then
                                RenewSocket()
                                Dim x As Long = sw.ElapsedMilliseconds
                                Using outfile As StreamWriter = New StreamWriter("Connect.txt", True)
                                    outfile.WriteLine(Now.ToString + "  connect timeout: " + x.ToString + "   counter: " + ctr.ToString)
                                End Using
                                Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                                    outfile.WriteLine(Now.ToString + "  connect timeout: " + x.ToString + "   counter: " + ctr.ToString)
                                End Using
                                Continue While
                            End If
                        Catch ex As Exception
                            ' Reached when waiting on the handle throws; the message is logged and
                            ' the attempt still counts toward the five, and an exception from
                            ' EndConnect goes to the outer handler instead.
                            _TCPSocket.EndConnect(iAsyncResult)
                            Dim x1 As Long = sw.ElapsedMilliseconds
                            Using outfile As StreamWriter = New StreamWriter("Connect.txt", True)
                                outfile.WriteLine(Now.ToString + "  connect error: " + ex.Message + "  time: " + x1.ToString + "   counter: " + ctr.ToString)
                            End Using
                            Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                                outfile.WriteLine(Now.ToString + "  connect error: " + ex.Message + "  time: " + x1.ToString + "   counter: " + ctr.ToString)
                            End Using
                            Continue While
                        End Try
                    End If

                    ' Reached once the wait handle signals, which happens on a refused connection
                    ' as well as on success; GetStream throws on an unconnected client, and the
                    ' outer handler logs that and moves on to the next attempt.
                    networkStream = _TCPSocket.GetStream

                    _IsConnected = _TCPSocket.Connected
                    If _IsConnected Then
                        connected = True
                    Else
                        Dim x As Long = sw.ElapsedMilliseconds
                        Using outfile As StreamWriter = New StreamWriter("Connect.txt", True)
                            outfile.WriteLine(Now.ToString + "  connect time: " + x.ToString + "   counter: " + ctr.ToString)
                        End Using
                        Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                            outfile.WriteLine(Now.ToString + "  connect time: " + x.ToString + "   counter: " + ctr.ToString)
                        End Using
                    End If

                Catch ex As Exception
                    ' An error in an attempt is logged and the loop continues, but an exception
                    ' from writing these logs here escapes Connect.
                    _IsConnected = _TCPSocket.Connected
                    Dim x As Long = sw.ElapsedMilliseconds
                    Using outfile As StreamWriter = New StreamWriter("Connect.txt", True)
                        outfile.WriteLine(ex.Message + "  " + Now.ToString + "  connect time: " + x.ToString + "   counter: " + ctr.ToString)
                    End Using
                    Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                        outfile.WriteLine(ex.Message + "  " + Now.ToString + "  connect time: " + x.ToString + "   counter: " + ctr.ToString)
                    End Using
                End Try
            End While

            sw.Stop()
            Dim t As Long = sw.ElapsedMilliseconds
            Using outfile As StreamWriter = New StreamWriter("Connect.txt", True)
                outfile.WriteLine(Now.ToString + "  connect time: " + t.ToString + "   counter: " + ctr.ToString)
            End Using
            Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                outfile.WriteLine(Now.ToString + "  connect time: " + t.ToString + "   counter: " + ctr.ToString)

            End Using
            ' The worker starts whatever the outcome, so after five failed attempts it polls an
            ' unconnected client until Disconnect cancels it; RunWorkerAsync throws while the
            ' worker from an earlier Connect is still busy.
            _backgroundWorker.RunWorkerAsync()
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            Try
                Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                    outfile.WriteLine(Now.ToString() + "  Disconnect")
                End Using
                ' networkStream is Nothing if Connect never reached GetStream; the resulting
                ' exception skips RenewSocket and lands in the handler below.
                networkStream.Close()
                RenewSocket()

                ' This reads the freshly created client, so it is False after a normal Disconnect.
                _IsConnected = _TCPSocket.Connected
            Catch ex As Exception
                If _TCPSocket.Client Is Nothing Then
                    _IsConnected = False
                Else
                    _IsConnected = _TCPSocket.Connected
                End If

            Finally
                ' CancelAsync only sets CancellationPending, and the polling loop checks it on its
                ' next pass, so NewData can still fire briefly after Disconnect returns.
                _backgroundWorker.CancelAsync()

            End Try
        End Sub

        ''' <summary>
        ''' Closes the client, which cannot connect again once closed, and puts a new one with the
        ''' same timeouts in its place, so that Connect can be called again.
        ''' </summary>
        Private Sub RenewSocket()
            Dim closed As TcpClient = _TCPSocket
            _TCPSocket = New TcpClient
            ' Copies the timeouts the setters already doubled, so they carry over unchanged rather
            ' than being doubled again.
            _TCPSocket.SendTimeout = closed.SendTimeout
            _TCPSocket.ReceiveTimeout = closed.ReceiveTimeout
            closed.Close()
        End Sub

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            Try
                Dim numRead As Integer
                Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                    outfile.WriteLine(Now.ToString + "  Read " + size.ToString + " bytes from: " + offset.ToString)
                End Using
                ' Blocks until at least one byte arrives or ReceiveTimeout elapses, and may return
                ' fewer bytes than size.
                numRead = networkStream.Read(buffer, offset, size)
                ' Storing what is left stops the worker from raising NewData just because this
                ' read lowered the count: with 20 bytes waiting and 12 read, both sides see 8 and
                ' the worker stays quiet.
                _previousAvailable = _TCPSocket.Available
                Return numRead
            Catch ex As Exception
                ' Any failure, including a call before Connect while networkStream is Nothing,
                ' returns -1 instead of throwing.
                Return -1
            End Try

        End Function

        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            Try
                ' The whole buffer is decoded for the log, not just the size bytes from offset.
                Dim s As String = System.Text.Encoding.ASCII.GetString(buffer)
                Using outfile As StreamWriter = New StreamWriter("ConnectTimes.txt", True)
                    outfile.WriteLine(Now.ToString + "  Write " + s + "   " + size.ToString + " bytes to: " + offset.ToString)
                End Using

                networkStream.Write(buffer, offset, size)
                ' Success returns 0 rather than a byte count, and any failure returns -1.
                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function

#End Region

#Region "Events"

        Friend Event NewData As NewDataEventHandler Implements IConnectionIO.NewData

        ''' <summary>
        ''' Passes Me as sender whatever sender it receives; the worker raises NewData directly
        ''' rather than through this method, so an override does not see those events.
        ''' </summary>
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent NewData(Me, e)
        End Sub

        ''' <summary>
        ''' DoWork runs on a thread-pool thread, so NewData handlers run off the caller's thread and
        ''' concurrently with Read.
        ''' </summary>
        Private Sub _BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _backgroundWorker.DoWork
            While Not _backgroundWorker.CancellationPending
                Try
                    ' Available is read twice, so a byte that arrives between the two reads is
                    ' folded into the stored count without its own comparison.
                    If _TCPSocket.Available <> _previousAvailable Then
                        _previousAvailable = _TCPSocket.Available
                        RaiseEvent NewData(Me, e)
                        ' The pause follows only a raised event; when the count is unchanged, the
                        ' loop checks again at once.
                        Thread.Sleep(50)
                    End If
                Catch ex As Exception
                    'handle an possible exception (happens if connection lost or is disconnected)
                End Try

            End While
        End Sub

#End Region

    End Class
End Namespace
