' Separates the connection surface open to any user (connecting, timeouts and device identity)
' from the Friend byte-level interface, which only this assembly can use for reading, writing and
' data notification. The NewDataEventHandler here is Friend and distinct from the public delegate
' of the same name in the Devices namespace.
Namespace Connections
    Public Interface IConnection
        Property ReadTimeout() As Integer
        Property WriteTimeout() As Integer
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property IsConnected() As Boolean
        ReadOnly Property Manufacturer() As String
        ReadOnly Property Model() As String
        ReadOnly Property ModelType() As System.Type
        ReadOnly Property Series() As String

    End Interface

    Friend Interface IConnectionIO
        Inherits IConnection
        Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
        Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
        ReadOnly Property Available() As Integer
        Event NewData As NewDataEventHandler

    End Interface

    Friend Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
End Namespace
