Namespace Devices
    ''' <summary>
    ''' Carries two counts with a new-data notification; both start at 0, and the setters store any
    ''' value as given, with no range check.
    ''' </summary>
    Public Class NewDataEventArgs
        Inherits System.EventArgs

        Private _scans As Integer = 0
        Public Property Scans() As Integer
            Set(ByVal value As Integer)
                _scans = value
            End Set
            Get
                Return _scans
            End Get
        End Property

        Private _channelsEnabled As Integer = 0
        Public Property ChannelsEnabled() As Integer
            Set(ByVal value As Integer)
                _channelsEnabled = value
            End Set
            Get
                Return _channelsEnabled
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Carries one position with a gap notification; it starts at 0 and, like the counts above, is
    ''' stored without any check.
    ''' </summary>
    Public Class GapEventArgs
        Inherits System.EventArgs

        Private _position As Integer = 0
        Public Property Position() As Integer
            Set(ByVal value As Integer)
                _position = value
            End Set
            Get
                Return _position
            End Get
        End Property
    End Class
End Namespace
