''' <summary>
''' Lets WPF bindings turn a font name string into a FontFamily and back. Convert builds a new
''' FontFamily from any string value and returns Nothing for Nothing or any other type. ConvertBack
''' returns the FontFamily's Source text, and also gives Nothing for anything that is not a
''' FontFamily. The target type, parameter and culture are ignored in both directions.
''' </summary>
Public NotInheritable Class FontFamilyConvertor
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
            ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        If TypeOf value Is String Then
            Return New System.Windows.Media.FontFamily(CType(value, String))
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
            ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.ConvertBack
        If value Is Nothing Then Return Nothing
        If TypeOf value Is System.Windows.Media.FontFamily Then
            Return CType(value, System.Windows.Media.FontFamily).Source
        End If
        Return Nothing
    End Function
End Class
