Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The instrument stand-in from stubs/ for one test: behind socat on a pseudo-terminal at Path or
''' on a local TCP port, or answering discovery. Dispose ends it.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    Private _Process As Process
    Private _Path As String
    Private _Connection As IConnection

    ''' <summary>
    ''' Runs the stand-in program with words for arguments: behind socat's endpoint, or on its own
    ''' when endpoint is Nothing.
    ''' </summary>
    Private Sub New(ByVal endpoint As String, ByVal ParamArray words() As Object)
        Dim output As New DirectoryInfo(AppContext.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar))
        Dim root As String = output.Parent.Parent.Parent.Parent.Parent.FullName
        Dim program As String = System.IO.Path.Combine(root, "stubs", "Instrument", "bin", output.Parent.Name, "net10.0", "Instrument.dll")
        Dim command As New List(Of String) From {"dotnet", program}
        command.AddRange(words.Select(Function(word) CStr(word)))
        If endpoint Is Nothing Then
            _Process = Process.Start("dotnet", command.Skip(1))
        Else
            _Process = Process.Start("socat", {endpoint, "EXEC:" & String.Join(" ", command)})
        End If
    End Sub

    ''' <summary>
    ''' A stand-in for model behind a new pseudo-terminal, streaming counts (which may begin with
    ''' the stand-in's cal= option).
    ''' </summary>
    Public Shared Function OnPty(ByVal model As String, ByVal serial As String, ByVal ParamArray counts() As Object) As StandIn
        Dim link As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "pribero-" & Guid.NewGuid.ToString("N"))
        Dim standIn As New StandIn("pty,raw,echo=0,link=" & link, New Object() {model, serial}.Concat(counts).ToArray)
        standIn._Path = link
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not File.Exists(link) AndAlso watch.ElapsedMilliseconds < 10000
            Thread.Sleep(50)
        End While
        Thread.Sleep(500)
        Return standIn
    End Function

    ''' <summary>
    ''' A stand-in for model listening on 127.0.0.1:port, streaming counts.
    ''' </summary>
    Public Shared Function OnTcp(ByVal model As String, ByVal port As Integer, ByVal serial As String, ByVal ParamArray counts() As Object) As StandIn
        Dim standIn As New StandIn("TCP-LISTEN:" & port & ",bind=127.0.0.1,reuseaddr,fork", New Object() {model, serial}.Concat(counts).ToArray)
        Thread.Sleep(500)
        Return standIn
    End Function

    ''' <summary>
    ''' A TCP instrument for Ethernet discovery: model on port 10001 of its own loopback address.
    ''' </summary>
    Public Shared Function AtAddress(ByVal model As String, ByVal address As String, ByVal serial As String) As StandIn
        Return New StandIn("TCP-LISTEN:10001,bind=" & address & ",reuseaddr,fork", model, serial)
    End Function

    ''' <summary>
    ''' The responder to discovery requests on 127.0.0.1:30718, for instruments given as
    ''' ADDRESS=HARDWARE-ADDRESS.
    ''' </summary>
    Public Shared Function Responder(ByVal ParamArray instruments() As Object) As StandIn
        Dim standIn As New StandIn(Nothing, New Object() {"respond"}.Concat(instruments).ToArray)
        Thread.Sleep(1000)
        Return standIn
    End Function

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>
    ''' Gives device a UsbConnection on this stand-in's pseudo-terminal, or a TCPConnection to
    ''' 127.0.0.1:port with a read timeout like the serial port's, through its Connection
    ''' property, and opens it.
    ''' </summary>
    Public Function Attach(Of TDevice As IDevice)(ByVal device As TDevice, Optional ByVal port As Integer = 0, Optional ByVal connect As Boolean = True) As TDevice
        If port = 0 Then
            Dim usb As New UsbConnection(device.GetType)
            usb.Port = _Path
            device.Connection = usb
        Else
            Dim tcp As New TCPConnection(device.GetType)
            tcp.IPAddress = "127.0.0.1"
            tcp.Port = port
            tcp.ReadTimeout = 500
            device.Connection = tcp
        End If
        _Connection = device.Connection
        If connect Then device.Connection.Connect()
        Return device
    End Function

    ''' <summary>
    ''' Starts device and waits for its first NewData.
    ''' </summary>
    Public Shared Sub StartAndWait(ByVal device As IDevice)
        Dim arrived As New ManualResetEventSlim
        AddHandler device.NewData, Sub(sender, e) arrived.Set()
        Assert.Equal(StartResultCode.Success, device.Start())
        Assert.True(arrived.Wait(10000), "no NewData")
    End Sub

    ''' <summary>
    ''' Disconnects the attached connection, which ends a TCPConnection's reading thread, and ends
    ''' the stand-in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _Connection IsNot Nothing Then _Connection.Disconnect()
        If Not _Process.HasExited Then _Process.Kill(True)
        _Process.WaitForExit()
    End Sub

End Class
