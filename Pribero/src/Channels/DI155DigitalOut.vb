' Drives the device's digital output by writing one ASCII command per call over the connection;
' unlike the input channel it has no buffer, and it reports a fixed rate and direction.
Namespace Channels
Public Class DI155DigitalOut
	Implements IDigital, IOut
	
	Private _Device As Devices.IDevice
	Friend _number As Integer
	Private _enabled As Boolean
	Private _acquisitionMethod As OversamplingMethod
	Private _OverSamplingFactor As Double
	Private _dataRange As New Range(Of Double)
	Private _IOdirection As IODirection
	
	Public Sub New(ByVal device As Devices.IDevice)
		Me._Device = device
		Me._enabled = False
		' The channel number starts at 11 rather than at the channel's position in the device
		' list.
		Me._number = 11
		Me._IOdirection = IODirection.Output
		Me._acquisitionMethod = OversamplingMethod.LastPoint
		Me._OverSamplingFactor = 1
		Me._dataRange.Maximum = 15
		Me._dataRange.Minimum = 0
	End Sub
	
	Public Property OversamplingMethod() As OversamplingMethod Implements IChannel.OversamplingMethod
		Get
			Return _acquisitionMethod
		End Get
		Set
			Throw New NotImplementedException
		End Set
	End Property
	
	Public Property OversamplingFactor() As Double
		Get
			Return _OverSamplingFactor
		End Get
		Set
			Throw New NotImplementedException
		End Set
	End Property
	
	Public Property Enabled() As Boolean Implements IChannel.Enabled
		Get
			Return _enabled
		End Get
		Set (value As Boolean)
			_enabled = value
		End Set
	End Property
	
	Public ReadOnly Property Number() As Integer Implements IChannel.Number
		Get
			Return Me._number
		End Get
	End Property
	
	Public Property SampleRate() As Double Implements IChannel.SampleRate
		get
			' Always 0, and setting a rate has no effect.
			return 0
		end get
		set (Value As Double)
		End Set
	End Property
	
	Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
		Get
			Return Me._dataRange
		End Get
	End Property
	
	Public Property Direction() As IODirection Implements IDigital.Direction
		Get
			return Me._iodirection
		end get
		set
		end set
	End Property
	
	Public Function SetData(Of T)(ByVal buffer() As T,ByVal offset As Integer,ByVal size As Integer) As Integer Implements IOut.SetData
		Try
			Dim outstring As String
			Dim value As String
			' Only buffer(0) is sent; offset and size are not used. The value passes through its
			' text form to Integer and then to at least two uppercase hex digits: 10 becomes "0A",
			' which sends "D0A" plus a carriage return, and 300 becomes "12C".
			value = CInt(buffer(0).ToString).ToString("X2")
			outstring = "D" & value & vbCr
			' ASCII gives one byte per character, so Len matches the byte count. A connection that
			' isn't IConnectionIO, an empty buffer or a write timeout each end in -1.
			DirectCast(Me._Device.Connection, Connections.IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(outstring),0, Len(outstring))
			Return 0
		Catch ex As Exception
			Return -1
		End Try
	End Function
	
End Class
End Namespace
