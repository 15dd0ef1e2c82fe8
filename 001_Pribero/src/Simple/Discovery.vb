Imports Pribero.Connections

Namespace Simple
    ''' <summary>
    ''' Discovery for callers of the simple layer: every instrument found comes back as a
    ''' PriberoDevice.
    ''' </summary>
    Public NotInheritable Class Discovery

        Private Sub New()
        End Sub

        ''' <summary>
        ''' One PriberoDevice for each connection Connections.Discovery.DiscoverAll finds with a
        ''' known model; an empty array when none is found.
        ''' </summary>
        Public Shared Function DiscoverAllDevices() As PriberoDevice()
            Dim devices As New List(Of PriberoDevice)
            For Each connection As IConnection In Connections.Discovery.DiscoverAll()
                If connection IsNot Nothing AndAlso connection.ModelType IsNot Nothing Then
                    devices.Add(New PriberoDevice(connection))
                End If
            Next
            Return devices.ToArray
        End Function

    End Class
End Namespace
