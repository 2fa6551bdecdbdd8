Namespace Converter

    ''' <summary>
    ''' Foreground of a market list row (gsTT_Market_View) from its change marker: a rise is green,
    ''' a fall red, no change or no number black.
    ''' </summary>
    Public NotInheritable Class ColorConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim change As Double
            If value Is Nothing OrElse Not Double.TryParse(value.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, change) Then Return Brushes.Black
            If change > 0 Then Return Brushes.Green
            If change < 0 Then Return Brushes.Red
            Return Brushes.Black
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
