' Defines what every device offers: its channels, its connection, run state and clock figures,
' starting and stopping acquisition, and reading interleaved data into a caller's buffer.
' GetInterleavedData counts in scans rather than single values. Events report new data and gaps,
' and Start reports its outcome as a StartResultCode.
Imports Pribero.Channels
Imports Pribero.Connections

Namespace Devices
    Public Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub GapEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Interface IDevice

        ReadOnly Property Channels() As List(Of IChannel)
        ReadOnly Property IsRunning() As Boolean
        ReadOnly Property BaseClockFrequency() As Double
        ReadOnly Property BurstRateDivider As List(Of Double)
        Property Connection() As IConnection
        ReadOnly Property SerialNumber() As String
        Property NewDataMinimum() As Integer
        Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean
        Function Start() As StartResultCode
        Sub [Stop]()
        Function GetInterleavedData(Of T)(buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer
        Event NewData As NewDataEventHandler
        Event Gap As GapEventHandler
    End Interface

    Public Enum StartResultCode
        Success
        GeneralFailure
    End Enum
End Namespace
