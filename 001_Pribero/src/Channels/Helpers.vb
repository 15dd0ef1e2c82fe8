Namespace Channels

    Public NotInheritable Class Helpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The kind checks run in order and the first match wins. " In" and " Out" are appended
        ''' independently, so a type matching both ends with " In Out".
        ''' </summary>
        Public Function GetChannelTypeName(ByVal channel As Type) As String
            Dim result As String
            If channel.IsAssignableFrom(GetType(IAnalogVoltage)) Then
                result = "Analog Voltage"
            ElseIf channel.IsAssignableFrom(GetType(IAnalogCurrent)) Then
                result = "Analog Current"
            ElseIf channel.IsAssignableFrom(GetType(IDigital)) Then
                result = "Digital"
            ElseIf channel.IsAssignableFrom(GetType(ICounter)) Then
                result = "Counter"
            ElseIf channel.IsAssignableFrom(GetType(IFrequency)) Then
                result = "Frequency"
            ElseIf channel.IsAssignableFrom(GetType(IThermocouple)) Then
                result = "Thermocouple"
            Else
                result = "Unknown"
            End If
            If channel.IsAssignableFrom(GetType(IIn)) Then
                result = result + " In"
            End If
            If channel.IsAssignableFrom(GetType(IOut)) Then
                result = result + " Out"
            End If
            Return result
        End Function

    End Class

End Namespace
