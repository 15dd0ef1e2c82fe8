''' <summary>
''' Checks that Helpers.GetChannelTypeName gives each channel class its display name and "Unknown"
''' for any other type. Also checks that ScaleHelpers.UsingSlopeOffset writes slope times input plus
''' offset, and throws when the output is too short.
''' </summary>
Public Class HelpersTests

    <Theory>
    <InlineData(GetType(DI149DigitalOut), "Digital Out")>
    <InlineData(GetType(DI145AnalogVoltageIn), "Analog Voltage In")>
    <InlineData(GetType(DI149CounterIn), "Counter In")>
    <InlineData(GetType(DI149FrequencyIn), "Frequency In")>
    <InlineData(GetType(DI245ThermocoupleIn), "Thermocouple In")>
    <InlineData(GetType(DI710Digital), "Digital In Out")>
    <InlineData(GetType(String), "Unknown")>
    Public Sub GetChannelTypeNameNamesEachKind(channel As Type, expected As String)
        Assert.Equal(expected, Helpers.GetChannelTypeName(channel))
    End Sub

    <Fact>
    Public Sub UsingSlopeOffsetScalesAndRejectsShortOutput()
        Dim output(3) As Double
        ScaleHelpers.UsingSlopeOffset(New Integer() {3, -1, 0}, output, 2, 1)
        ' With slope 2 and offset 1, the inputs 3, -1 and 0 give 7, -1 and 1; the fourth element
        ' stays 0.
        Assert.Equal(New Double() {7, -1, 1, 0}, output)

        ' A one-element output for two inputs throws instead of truncating.
        Assert.Throws(Of IndexOutOfRangeException)(
            Sub() ScaleHelpers.UsingSlopeOffset(New Integer() {1, 2}, New Double(0) {}, 2, 1))
    End Sub

End Class
