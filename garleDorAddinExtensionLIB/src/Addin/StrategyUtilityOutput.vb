Namespace Addin

    ''' <summary>
    ''' The answer of a utility: its items (status, named values, order adjustments and commands).
    ''' It is valid when it has no errors and none of its status items is False.
    ''' </summary>
    <Serializable()> Public Class StrategyUtilityOutput : Inherits OutputTechnicalBase

        Public Property Items As New List(Of StrategyUtilityOutputItem)

        Public Sub Add(e As StrategyUtilityOutputItem)
            Items.Add(e)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not HasErrors AndAlso Not Items.OfType(Of StrategyUtilityItemStatus).Any(Function(s) Not s.Value)
            End Get
        End Property

        ''' <summary>The named value under Key, else the first status (1 for True, 0 for False).</summary>
        Public Overrides Function GetOutputValue(Key As String) As Double?
            Dim kv = Items.OfType(Of StrategyUtilityItemKeyValuePair).FirstOrDefault(Function(i) Key = Nothing OrElse String.Equals(i.Key, Key, StringComparison.OrdinalIgnoreCase))
            If kv IsNot Nothing Then
                Dim d As Double
                If kv.Value IsNot Nothing AndAlso Double.TryParse(kv.Value.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
                Return Nothing
            End If
            Dim st = Items.OfType(Of StrategyUtilityItemStatus).FirstOrDefault
            If st Is Nothing Then Return Nothing
            Return If(st.Value, 1.0, 0.0)
        End Function

    End Class

End Namespace
