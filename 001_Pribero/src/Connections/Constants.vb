Imports System.IO.Ports

Namespace Connections
    Friend NotInheritable Class Constants

        Public Const Manufacturer As String = "PRIBERO Instruments, Inc"

#Region "DI-808 and DI-808H"
        ''' <summary>
        ''' Same count as the channel ring buffers, which repeat the literal instead of reading this
        ''' constant.
        ''' </summary>
        Public Const DEFAULT_DATA_BUFFER_SIZE As Integer = 1000000

        Public Const COMMAND_TIMEOUT As Integer = 10000

#End Region '"DI-808 and DI-808H"

    End Class

End Namespace
