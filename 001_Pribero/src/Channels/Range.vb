Namespace Channels
    ''' <summary>
    ''' A span of values from Minimum to Maximum, such as an input range in volts or the raw counts
    ''' a channel can give.
    ''' </summary>
    Public Class Range(Of T)
        Private _Minimum As T
        Private _Maximum As T

        Public Property Minimum() As T
            Get
                Return _Minimum
            End Get
            Set(ByVal value As T)
                _Minimum = value
            End Set
        End Property

        Public Property Maximum() As T
            Get
                Return _Maximum
            End Get
            Set(ByVal value As T)
                _Maximum = value
            End Set
        End Property

    End Class
End Namespace
