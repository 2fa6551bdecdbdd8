Namespace Converter

    ''' <summary>
    ''' True when a bound collection (or count) holds at least one item (a DataForm resource).
    ''' </summary>
    Public NotInheritable Class CountCheckConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is ICollection Then Return CType(value, ICollection).Count > 0
            ' A string is also IEnumerable; excluding it lets text such as "5" fall through to the
            ' number test below instead of counting characters. MoveNext reads only the first
            ' item.
            If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then Return CType(value, IEnumerable).GetEnumerator.MoveNext
            Dim count As Double
            ' Anything else is read as a number in the current culture: "3" gives True, while "0",
            ' "-2", "abc" or Nothing give False.
            Return value IsNot Nothing AndAlso Double.TryParse(value.ToString, count) AndAlso count > 0
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
