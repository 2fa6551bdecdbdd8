' A WPF value converter that turns a SolidColorBrush into its Color for binding. A Color passes
' through unchanged, and null or any other type yields Nothing.
Imports garleDor.Abstracts

Public NotInheritable Class ColorBrushConvertor
	Implements Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		If value Is Nothing Then Return Nothing
		If TypeOf value Is System.Windows.Media.SolidColorBrush Then Return CType(value, Windows.Media.SolidColorBrush).Color
		If TypeOf value Is System.Windows.Media.Color Then Return value
		Return Nothing
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		' This converter never rebuilds a brush in this direction and always returns Nothing.
		Return Nothing
	End Function

End Class
