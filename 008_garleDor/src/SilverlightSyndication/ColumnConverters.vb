' Three one-way binding converters turn syndication feed values into display values: the first
' link's URI, plain text taken from HTML with an optional length cap, and a short date string.
' Each ConvertBack throws, so these converters suit only one-way bindings.
Namespace SilverlightSyndication
    <Serializable()> Public NotInheritable Class LinkConverter
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.Convert
            ' The value must be a non-empty link collection; only the first link's Uri is returned
            ' and any others are ignored.
            Return (CType(value, System.Collections.ObjectModel.Collection(Of System.ServiceModel.Syndication.SyndicationLink)))(0).Uri
        End Function

        Public Function ConvertBack(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    <Serializable()> Public NotInheritable Class HtmlConverter
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.Convert
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim ta As Int32 = 0
            ' The converter parameter is read as a maximum length; a missing or non-numeric
            ' parameter leaves ta at 0, which turns truncation off.
            Int32.TryParse(DirectCast(parameter, [String]), ta)

            ' Tags are stripped before entities are decoded, so encoded text such as &lt;b&gt;
            ' survives as literal text.
            Dim sb As String = System.Text.RegularExpressions.Regex.Replace(TryCast(value, [String]), "<.*?>", "")

            ' A run of newlines followed by whitespace becomes one blank line, so "a\n  \n b"
            ' becomes "a\n\nb" because \s+ also swallows the later newline.
            sb = System.Text.RegularExpressions.Regex.Replace(sb, "\n+\s+", vbLf + vbLf)
            ' Only leading spaces are trimmed here; leading newlines or tabs stay.
            sb = sb.TrimStart(" "c)

            sb = System.Net.WebUtility.HtmlDecode(sb)

            ' With parameter 100, a 150-character result keeps its first 99 characters, and
            ' shorter text is returned whole.
            If ta > 0 AndAlso sb.Length >= ta Then
                sb = sb.Substring(0, ta - 1)
            End If

            Return sb
        End Function

        Public Function ConvertBack(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

    <Serializable()> Public NotInheritable Class DateOnlyConverter
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.Convert
            ' The value must be a DateTimeOffset; its own clock time is used without conversion to
            ' local time, and the date is formatted with the current culture rather than the
            ' culture argument.
            Return DirectCast(value, DateTimeOffset).DateTime.ToShortDateString()
        End Function

        Public Function ConvertBack(ByVal value As [Object], ByVal targetType As Type, ByVal parameter As [Object], ByVal culture As System.Globalization.CultureInfo) As [Object] Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
