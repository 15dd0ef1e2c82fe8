' Builds display names for channel types from the interfaces they implement, and scales raw
' samples to volts with a caller's slope and offset; the private constructor leaves only shared
' use.
Namespace Channels

    Public NotInheritable Class Helpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The first matching kind in the order tested wins, then " In" and " Out" are appended for
        ''' IIn and IOut: a type with IAnalogVoltage and IIn but not IOut gives "Analog Voltage In".
        ''' </summary>
        Public Shared Function GetChannelTypeName(ByVal channel As Type) As String
            Dim result As String
            If GetType(IAnalogVoltage).IsAssignableFrom(channel) Then
                result = "Analog Voltage"
            ElseIf GetType(IAnalogCurrent).IsAssignableFrom(channel) Then
                result = "Analog Current"
            ElseIf GetType(IDigital).IsAssignableFrom(channel) Then
                result = "Digital"
            ElseIf GetType(ICounter).IsAssignableFrom(channel) Then
                result = "Counter"
            ElseIf GetType(IFrequency).IsAssignableFrom(channel) Then
                result = "Frequency"
            ElseIf GetType(IThermocouple).IsAssignableFrom(channel) Then
                result = "Thermocouple"
            Else
                result = "Unknown"
            End If
            If GetType(IIn).IsAssignableFrom(channel) Then
                result = result + " In"
            End If
            If GetType(IOut).IsAssignableFrom(channel) Then
                result = result + " Out"
            End If
            Return result
        End Function

        ''' <summary>
        ''' The conversion every analog voltage channel's ConvertToVolts makes with its own slope
        ''' and offset.
        ''' </summary>
        Friend Shared Function ConvertToVolts(Of T, Y)(ByVal rawData() As T, ByVal slope As Double, ByVal offset As Double) As Y()

            Dim index As Integer
            Dim converted As Y
            Dim volts As Double

            Dim reading() As Y

            Try
                ' Empty input gives an empty array, since UBound is -1; a null array or any failed
                ' conversion returns Nothing.
                ReDim reading(0 To UBound(rawData))
                For index = 0 To UBound(rawData)
                    ' Val parses the text form, so non-numeric text counts as 0: raw 8192 with
                    ' slope 20 / 16384 and offset 0 gives 10.
                    volts = (Val(rawData(index).ToString) * slope) + offset
                    ' converted starts as Y's default, so GetType works for value types; a
                    ' reference-type Y throws here and returns Nothing.
                    converted = Convert.ChangeType(volts, converted.GetType())
                    reading(index) = converted
                Next
                Return reading
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

    End Class

End Namespace
