' Declares the channel and connection contracts. IChannel holds what every channel shares, and the
' analog, counter, digital and frequency interfaces each add one capability. IIn and IOut stand
' apart from it, so a channel class combines a capability with a direction, as DI155DigitalIn does
' with IDigital and IIn. IConnection covers connecting and identity, and the Friend IConnectionIO
' adds raw byte transfer.
Namespace Channels
Public Interface IAnalogVoltage
	Inherits Channels.IChannel
	
	Property InputRange() As Range(Of Double)
End Interface

End Namespace
Namespace Channels
Public Interface IAnalogCurrent
	Inherits Channels.IChannel
	
	Property InputRange() As Range(Of Double)
End Interface

End Namespace
Namespace Channels
Public Interface IChannel
	Property Enabled() As Boolean
	''' <summary>
	''' Read-only here; DI155 channels hold it in a Friend field.
	''' </summary>
	ReadOnly Property Number() As Integer
	Property SampleRate() As Double
	Property OversamplingMethod() As Channels.OversamplingMethod
	ReadOnly Property DataRange() As Range(Of Double)
	
	
End Interface

End Namespace
Namespace Channels
Public Interface ICounter
	Inherits Channels.IChannel
	
	Sub Reset()
	
End Interface

End Namespace
Namespace Channels
Public interface IDigital
	Inherits Channels.IChannel
	
	Property Direction() As Channels.IODirection
	
End Interface
End Namespace
Namespace Channels
Public Interface IFrequency
	Inherits Channels.IChannel
	
	Property Rate() As Double
End Interface

End Namespace
Namespace Channels
Public Interface IIn
	ReadOnly Property Available() As Integer
	''' <summary>
	''' In DI155DigitalIn this returns only after size values have been written from offset on, and
	''' returns size, or -1 on failure.
	''' </summary>
	Function GetData(Of T) (ByVal buffer() as T, ByVal offset As Integer, ByVal size As Integer) As Integer
End Interface

End Namespace
Namespace Channels
Public Interface IOut
	Function SetData(Of T) (ByVal buffer() as T, ByVal offset As Integer, ByVal size As Integer) As Integer
End Interface
End Namespace
Namespace Channels
Public Enum IODirection
	Input
	Output
	Both
End Enum

End Namespace
Namespace Channels
Public Enum OversamplingMethod
	Average
	LastPoint
	Minimum
	Maximum
End Enum

End Namespace
Namespace Connections
Public Interface IConnection
	Property ReadTimeout() As Integer
	Property WriteTimeout() As Integer
	
	Sub Connect()
	Sub Disconnect()
	
	ReadOnly Property IsConnected() As Boolean
	ReadOnly Property Manufacturer() As String
	ReadOnly Property Model() As String
	''' <summary>
	''' DiscoverModel compares this with the requested Type for exact equality.
	''' </summary>
	ReadOnly Property ModelType() As Type
	ReadOnly Property Series() As String
	ReadOnly Property SerialNumber() As String
End Interface

End Namespace
Namespace Connections
Friend Interface IConnectionIO
	Function Read(ByVal buffer() as Byte,ByVal offset As Integer,ByVal size As Integer) As Integer
	Function Write(ByVal buffer() as Byte,ByVal offset As Integer,ByVal size As Integer) As Integer
	
	ReadOnly Property Available() As Integer
End Interface

End Namespace
