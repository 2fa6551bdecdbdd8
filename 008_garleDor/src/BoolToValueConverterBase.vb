''' <summary>
''' Turns a Boolean into one of two values of type T (TrueValue, FalseValue, set where the converter
''' is declared) and back; BoolToVisibilityConverter fixes T to Visibility.
''' </summary>
Public MustInherit Class BoolToValueConverterBase(Of T)
    Implements IValueConverter

    Public Property TrueValue As T
    Public Property FalseValue As T

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return TrueValue
        Return FalseValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value IsNot Nothing AndAlso value.Equals(TrueValue)
    End Function
End Class
