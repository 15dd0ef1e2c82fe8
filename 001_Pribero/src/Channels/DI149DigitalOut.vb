' Represents the DI149 digital output as channel number 11. It reports fixed metadata and has no
' sample rate. Setting data formats one value as a hexadecimal ASCII command and writes it to the
' device connection. Its Direction and SampleRate setters ignore their values.
Imports Pribero.Connections
Imports Pribero.Devices

Namespace Channels

	Public Class DI149DigitalOut
		Implements IDigital
		Implements IOut

		Private _Device As IDevice
		''' <summary>
		''' Set to 11 by the constructor, one past the indices 0 to 10 that the input channels use.
		''' </summary>
		Friend _number As Integer
		Private _enabled As Boolean
		Private _acquisitionMethod As OversamplingMethod
		Private _OverSamplingFactor As Double
		Private _dataRange As New Range(Of Double)()
		Private _IOdirection As IODirection

		''' <summary>
		''' Starts disabled, as an output, with a data range of 0 to 15 and last-point oversampling
		''' with factor 1.
		''' </summary>
		Sub New (ByVal device As Pribero.Devices.IDevice)
			_number = 11
			_Device = device
			_enabled = False
			_acquisitionMethod = OversamplingMethod.LastPoint
			_OverSamplingFactor = 1.0
			_dataRange.Maximum = 15
			_dataRange.Minimum = 0
			_IOdirection = IODirection.Output
		End Sub

		Public ReadOnly Property OversamplingMethod As Pribero.Channels.OversamplingMethod
			Get
				Return _acquisitionMethod
			End Get
		End Property

		Public ReadOnly Property OversamplingFactor As Double
			Get
				Return _OverSamplingFactor
			End Get
		End Property

		Public Property Enabled As Boolean Implements Pribero.Channels.IChannel.Enabled
			Get
				Return _enabled
			End Get
			Set(value As Boolean)
				_enabled = value
			End Set
		End Property

		Public ReadOnly Property Number As Integer Implements Pribero.Channels.IChannel.Number
			Get
				Return _number
			End Get
		End Property

		Public Property SampleRate As Double Implements Pribero.Channels.IChannel.SampleRate
			Get
				' The output has no sample rate: it always reports 0, and the setter ignores its
				' value.
				Return 0.0
			End Get
			Set(value As Double)
			End Set
		End Property

		Public ReadOnly Property DataRange As Range(Of Double) Implements Pribero.Channels.IChannel.DataRange
			Get
				Return _dataRange
			End Get
		End Property

		''' <summary>
		''' Fixed at Output by the constructor; the setter discards its value.
		''' </summary>
		Public Property Direction As Pribero.Channels.IODirection Implements Pribero.Channels.IDigital.Direction
			Get
				Return _IOdirection
			End Get
			Set(value As Pribero.Channels.IODirection)
			End Set
		End Property

		''' <summary>
		''' Only buffer(offset) is sent; size is ignored. Returns -1 on any failure, such as
		''' non-integer text or a connection that is not IConnectionIO.
		''' </summary>
		Public Function SetData(Of T) (ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements Pribero.Channels.IOut.SetData

			Try
				' Decimal value to hex string (1 = 01 = D01)
				Dim hex As String = CInt(buffer(offset).ToString()).ToString("X2")

				' A value of 10 becomes "0A", so "D0A" followed by a carriage return is sent; X2
				' sets only a minimum width, so 300 gives "12C".
				Dim setDigOutValue As String = "D" & hex & vbCr

				' Len equals the byte count here because ASCII encodes each character as one byte.
				CType(_Device.Connection, IConnectionIO).Write (System.Text.Encoding.ASCII.GetBytes (setDigOutValue), 0, Len (setDigOutValue))

				Return 0

			Catch ex As Exception
				Return -1
			End Try
		End Function
	End Class

End Namespace
