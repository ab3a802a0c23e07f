''' <summary>
''' Writes input(i) x slope + offset into output(i), converting through Double to Y; output must be
''' at least as long as input. Example: 100 with slope 0.02 and offset -10 gives -8.
''' </summary>
Public NotInheritable Class ScaleHelpers
	Public Sub New()
	End Sub
	
	Public Shared Sub UsingSlopeOffset(Of T,Y)(ByVal input() As T,ByVal output() As Y,ByVal slope As Double,ByVal offset As Double)
		Dim idx As Integer = 0
		If input.Length > output.Length Then
			Throw New IndexOutOfRangeException
		End If
		Dim tmpval As Double
		
		For Each inVal as T in input
				tmpval = CType(Convert.ChangeType(inVal, tmpval.GetType), Double)
				tmpval = tmpval * slope + offset
				output(idx) = CType(Convert.ChangeType(tmpval, GetType(Y)), Y)
				idx += 1
		Next
	End Sub
	
End Class
