Imports System.IO.Ports

Namespace Connections
    Friend NotInheritable Class Constants

        Public Const Manufacturer As String = "PRIBERO Instruments, Inc"

#Region "DI-808 and DI-808H"
        ''' <summary>
        ''' The number of entries in each channel's ring buffer, and of scans in each device's
        ''' interleaved buffer.
        ''' </summary>
        Public Const DEFAULT_DATA_BUFFER_SIZE As Integer = 1000000

        Public Const COMMAND_TIMEOUT As Integer = 10000

#End Region '"DI-808 and DI-808H"

    End Class

End Namespace
