Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices
Public Interface IDevice
	
	''' <summary>
	''' DI155 channels cast fixed indices: 0 to 7 analog voltage in, 8 digital in, 9 frequency in,
	''' 10 counter in.
	''' </summary>
	ReadOnly Property Channels() As List(Of IChannel)
	ReadOnly Property IsRunning() As Boolean
	Property Connection() As Connections.IConnection
	Property NewDataMinimum() As Integer
	
	Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean
	Function Start() As StartResultCode
	Sub [Stop]()
	Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer
	Event NewData(ByVal sender As Object, ByVal e As EventArgs)
	Event Gap(ByVal sender As Object, ByVal e As EventArgs)
End Interface

Public Enum StartResultCode
	Success
	GeneralFailure
End Enum

End Namespace
