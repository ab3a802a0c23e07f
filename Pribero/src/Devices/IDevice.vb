Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices
Public Interface IDevice
	
	''' <summary>
	''' DI155 channels cast fixed indices: 0 to 3 analog voltage in, 4 digital in, 5 frequency in,
	''' 6 counter in, 7 digital out.
	''' </summary>
	ReadOnly Property Channels() As List(Of IChannel)
	ReadOnly Property IsRunning() As Boolean
	Property Connection() As Connections.IConnection
	Property NewDataMinimum() As Integer
	
	Function ChangeChannelType(ByVal number As Integer, ByVal newType As Type) As Boolean
	Function Start() As StartResultCode
	Sub [Stop]()
	Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer
	Event NewData As NewDataEventHandler
	Event Gap As GapEventHandler
End Interface

Public Delegate Sub NewDataEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub GapEventHandler(ByVal sender As Object, ByVal e As EventArgs)

Public Enum StartResultCode
	Success
	GeneralFailure
End Enum

End Namespace
