' Applies value times slope plus offset to each input element, converting through Double, and
' stores the result at the same index in the output array.
Imports System

Public NotInheritable Class ScaleHelpers
    Public Shared Sub UsingSlopeOffset(Of T, Y)(ByVal input() As T, ByVal output() As Y, ByVal slope As Double, ByVal offset As Double)

        'Make sure length of both arrays match
        Dim _inCounter As Integer = 0

        ' An output longer than the input is allowed, and its extra elements stay unchanged.
        If input.Length > output.Length Then
            Throw New IndexOutOfRangeException
        End If

        Dim _tempvoltage As Double
        For Each _in As T In input
            _tempvoltage = Convert.ChangeType(_in, _tempvoltage.GetType)
            'Apply calibration
            _tempvoltage = _tempvoltage * slope + offset
            ' For example, an input of 2 with slope 1.5 and offset 0.5 gives 3.5.
            output(_inCounter) = Convert.ChangeType(_tempvoltage, GetType(Y))
            _inCounter = _inCounter + 1
        Next

    End Sub


End Class
