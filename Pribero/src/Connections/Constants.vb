Namespace Connections
Friend NotInheritable Class Constants
	Public Const Manufacturer As String = "PRIBERO Instruments, Inc"
	''' <summary>
	''' The number of scans each ring buffer holds, a channel's and the device's interleaved one.
	''' </summary>
	Public Const DEFAULT_DATA_BUFFER_SIZE As Integer = 1000000 
	Public Sub New()
	End Sub
End Class
End Namespace
