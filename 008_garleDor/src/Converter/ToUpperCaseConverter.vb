Namespace Converter

    ''' <summary>
    ''' Shows a bound text in upper case (a DataForm resource).
    ''' </summary>
    Public NotInheritable Class ToUpperCaseConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing passes through unchanged instead of failing on ToString.
            If value Is Nothing Then Return Nothing
            ' Casing follows the binding's culture, or the thread's current culture when none is
            ' given; any non-text value is upper-cased through its ToString form.
            Return value.ToString.ToUpper(If(culture, Globalization.CultureInfo.CurrentCulture))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' One-way only: Binding.DoNothing leaves the source property unchanged when the shown
            ' text is edited.
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
