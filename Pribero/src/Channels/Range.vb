Namespace Channels
''' <summary>
''' A lower and upper bound, such as a channel's input, data or frequency range.
''' </summary>
Public Class Range(Of T)
	Public Property Minimum As T
	Public Property Maximum As T
End Class
End Namespace
