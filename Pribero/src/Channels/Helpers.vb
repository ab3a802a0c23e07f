Namespace Channels
''' <summary>
''' Checks run in the order below, so a type implementing several channel kinds gets only the first
''' matching name. The direction suffixes are added afterwards.
''' </summary>
Public NotInheritable Class Helpers
	
	Private Sub New()
	End Sub
	
	''' <summary>
	''' Return a string that describes the set of interfaces that are implemented in the type listed.
	''' </summary>
	''' <param name="channel">The channel type to describe.</param>
	Public Shared Function GetChannelTypeName(channel As Type) As String
		Dim type As String = ""
		
		If GetType(Channels.IAnalogVoltage).IsAssignableFrom(channel) Then
			type = "Analog Voltage"
		ElseIf GetType(Channels.IAnalogCurrent).IsAssignableFrom(channel) Then
			type = "Analog Current"
		ElseIf GetType(Channels.IDigital).IsAssignableFrom(channel) Then
			type = "Digital"
		ElseIf GetType(Channels.ICounter).IsAssignableFrom(channel) Then
			type = "Counter"
		ElseIf GetType(Channels.IFrequency).IsAssignableFrom(channel) Then
			type = "Frequency"
		Else
			type = "Unknown"
		End If
		
		' A type implementing both IIn and IOut gets both suffixes, e.g. "Digital In Out".
		If GetType(IIn).IsAssignableFrom(channel) Then
			type = type & " In"
		End If
		If GetType(IOut).IsAssignableFrom(channel) Then
			type = type & " Out"
		End If
		
		Return type
	End Function
	
End Class
End Namespace
