' Binds an enum property to a ComboBox selected index whose items follow the order of
' Enum.GetNames for the type given to the constructor. ConvertBack turns the index back into the
' enum value through Enum.Parse on the name at that position.
Imports System.Windows

Public NotInheritable Class EnumerationComboxSelectedIndexConvertor
	Implements System.Windows.Data.IValueConverter

	Public PropertyType As Type

	Sub New(ByVal tPropertyType As Type)
		PropertyType = tPropertyType
	End Sub

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		If value Is Nothing AndAlso Not IsNumeric(value) Then Return Nothing
		' A plain number that is not an enum is matched against the enum's values as strings, so
		' with values 0, 1, 2 the number 2 gives index 2. An enum value or a name string is
		' matched by name instead, and no match gives -1.
		If IsNumeric(value) AndAlso Not value.GetType.IsEnum Then Return Array.IndexOf((From i As Integer In [Enum].GetValues(PropertyType) Select s = i.ToString).ToArray, value.ToString)
		Return Array.IndexOf([Enum].GetNames(PropertyType), value.ToString)
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		If value Is Nothing Then Return Nothing
		' The index picks the name from the same GetNames order that Convert uses. -1, when
		' nothing is selected, returns Nothing; an index past the names throws.
		If CType(value, Int32) < 0 Then Return Nothing
		Return [Enum].Parse(PropertyType, [Enum].GetNames(PropertyType)(CType(value, Int32)), True)
	End Function
End Class
