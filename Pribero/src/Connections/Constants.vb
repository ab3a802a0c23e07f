Namespace Connections
Friend NotInheritable Class Constants
	Public Const Manufacturer As String = "PRIBERO Instruments, Inc"
	''' <summary>
	''' Same value as the DI155DigitalIn ring size, which uses literals instead of this constant.
	''' </summary>
	Public Const DEFAULT_DATA_BUFFER_SIZE As Integer = 1000000 
	Public Sub New()
	End Sub
End Class
End Namespace
