' Carries byte traffic to a device over a serial port, taking the model name from the device type
' given to the constructor and, for some models, setting the baud rate and RTS handshake as well.
' Port names the serial port that Connect opens, and Connect also forwards the port's DataReceived
' events as NewData. Read, Write and Available pass straight through to the SerialPort and, unlike
' TCPConnection, let its exceptions reach the caller. At the interface, a timeout of 0 means no
' limit and is translated to the port's -1.
Imports System.IO.Ports
Imports Pribero.Devices

Namespace Connections
    Public Class UsbConnection
        Implements IConnection, IConnectionIO

        Friend Const VID_PRIBERO_S As String = "VID_0683"

#Region "Declarations"

        ''' <summary>
        ''' Created once in the constructor; Connect and Disconnect open and close this same
        ''' instance, so it can be reopened.
        ''' </summary>
        Protected Friend WithEvents _SerialPort As SerialPort
        Private _Manufacturer As String
        Private _Model As String
        Private _ModelType As Type
        Private _Series As String


#End Region

#Region "Constructors"

        ''' <summary>
        ''' Hidden so that every connection is built with a model type.
        ''' </summary>
        Private Sub New()

        End Sub


        Public Sub New(ByVal model As Type)
            _ModelType = model

            _Manufacturer = Constants.Manufacturer
            _SerialPort = New SerialPort

            ' Uses exact Type matching as in TCPConnection; the first three models keep
            ' SerialPort's default baud rate and handshake, the rest are set per model, and any
            ' other type throws NotSupportedException.
            Select Case _ModelType
                Case GetType(DI145)
                    _Model = "DI-145"
                    _Series = "DI-145"
                Case GetType(DI149)
                    _Model = "DI-149"
                    _Series = "DI-149"
                Case GetType(DI155)
                    _Model = "DI-155"
                    _Series = "DI-155"
                Case GetType(DI710)
                    _Model = "DI-710"
                    _Series = "DI-710"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Ports.Handshake.RequestToSend
                Case GetType(DI718)
                    _Model = "DI-718"
                    _Series = "DI-718"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Ports.Handshake.RequestToSend
                Case GetType(DI718Bx)
                    _Model = "DI-718Bx"
                    _Series = "DI-718Bx"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Ports.Handshake.RequestToSend
                Case GetType(DI245)
                    _Model = "DI-245"
                    _Series = "DI-245"
                    _SerialPort.BaudRate = 115200
                    _SerialPort.Handshake = Ports.Handshake.RequestToSend
                Case GetType(DI808)
                    _Model = "DI-808"
                    _Series = "DI-808"
                    _SerialPort.BaudRate = 115200
                    _SerialPort.Handshake = Ports.Handshake.RequestToSend
                Case Else
                    Throw New NotSupportedException
            End Select

            ' A threshold of 1 makes DataReceived, and so NewData, fire as soon as any byte is
            ' waiting.
            _SerialPort.ReceivedBytesThreshold = 1
            ' 500 ms applies until ReadTimeout or WriteTimeout is set; a Read or Write that takes
            ' longer throws TimeoutException.
            _SerialPort.ReadTimeout = 500
            _SerialPort.WriteTimeout = 500
            ' SerialPort's ReadLine and WriteLine would use carriage return as the line end; Read
            ' and Write here work on raw bytes and ignore it.
            _SerialPort.NewLine = Chr(13)

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' 0 maps to the port's -1, the getter maps -1 back to 0, and negatives are ignored: set 0
        ''' and the port waits without limit while the getter reads 0; set -5 and nothing changes.
        ''' </summary>
        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                If _SerialPort.ReadTimeout = -1 Then
                    Return 0
                Else
                    Return _SerialPort.ReadTimeout
                End If
            End Get
            Set(ByVal value As Integer)
                If value = 0 Then
                    _SerialPort.ReadTimeout = -1
                ElseIf value > 0 Then
                    _SerialPort.ReadTimeout = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Uses the same mapping as ReadTimeout: 0 for no limit, negative values ignored.
        ''' </summary>
        Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
            Get
                If _SerialPort.WriteTimeout = -1 Then
                    Return 0
                Else
                    Return _SerialPort.WriteTimeout
                End If
            End Get
            Set(ByVal value As Integer)
                If value = 0 Then
                    _SerialPort.WriteTimeout = -1
                ElseIf value > 0 Then
                    _SerialPort.WriteTimeout = value
                End If
            End Set
        End Property

#End Region

#Region "Methods"

        Public Sub Connect() Implements IConnection.Connect
            ' The port opens at the rate the constructor chose for the model.
            _SerialPort.Open()
            ' The handler is added only after Open succeeds; if Open throws, as on a port that is
            ' already open, no second handler is added, so each DataReceived yields one NewData.
            AddHandler _SerialPort.DataReceived, AddressOf OnNewData
        End Sub

        ''' <summary>
        ''' The handler is removed first so no NewData fires during close, and pending input is
        ''' discarded. Any exception is ignored; input that cannot be discarded, as from a device
        ''' that is gone, still lets the port close. IsConnected then reports the port's actual
        ''' state.
        ''' </summary>
        Public Sub Disconnect() Implements IConnection.Disconnect
            Try
                RemoveHandler _SerialPort.DataReceived, AddressOf OnNewData
                _SerialPort.DiscardInBuffer()
                _SerialPort.Close()
            Catch ex As Exception
                Try
                    _SerialPort.Close()
                Catch
                End Try
            End Try


        End Sub

        Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
            Get
                Return _SerialPort.IsOpen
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

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            ' Returns the number of bytes actually read, possibly fewer than size; with nothing to
            ' read, it waits up to ReadTimeout and then throws.
            Return _SerialPort.Read(buffer, offset, size)
        End Function

        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            _SerialPort.Write(buffer, offset, size)
            ' SerialPort.Write either sends every byte or throws, so size is the count written.
            Return size
        End Function

        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                ' Counts bytes received and not yet read, which is what a NewData handler can
                ' fetch with Read.
                Return _SerialPort.BytesToRead
            End Get
        End Property

#End Region

#Region "Events"

        Friend Event NewData As NewDataEventHandler Implements IConnectionIO.NewData

        ''' <summary>
        ''' Bound to DataReceived in Connect, so it runs on the port's event thread and passes the
        ''' serial-data arguments on as e.
        ''' </summary>
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent NewData(Me, e)
        End Sub

#End Region

        ''' <summary>
        ''' A new name takes effect at the next Connect; SerialPort rejects a name change while the
        ''' port is open.
        ''' </summary>
        Public Property Port As String
            Get
                Return _SerialPort.PortName
            End Get
            Set(value As String)
                _SerialPort.PortName = value
            End Set
        End Property
    End Class
End Namespace
