''' <summary>
''' Holds two bounds in either order. GetRangeString writes the smaller one first, so 5 and 2 give
''' "2-5".
''' </summary>
Public NotInheritable Class Range

	Public Value1 As Double
	Public Value2 As Double

	Sub New(ByVal v1 As Double, ByVal v2 As Double)
		Value1 = v1
		Value2 = v2
	End Sub

	Public Function GetRangeString() As String
		Return $"{Math.Min(Value1, Value2)}-{Math.Max(Value1, Value2)}"
	End Function

End Class
