Namespace Addin

    ''' <summary>
    ''' The answer of a property extension: the value for the target property (Data).
    ''' </summary>
    <Serializable()> Public Class PropertyExtensionOutput : Inherits OutputBase

        Public Property Data As New PropertyExtensionOutputItem

        Public Overrides Function GetOutputValue(Key As String) As Double?
            Dim d As Double
            If Data Is Nothing OrElse Data.PropertyExtensionValue Is Nothing Then Return Nothing
            If Double.TryParse(Data.PropertyExtensionValue.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

    End Class

End Namespace
