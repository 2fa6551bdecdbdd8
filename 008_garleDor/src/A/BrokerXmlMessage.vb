Imports System.Globalization
Imports System.Reflection
Namespace Global.A
''' <summary>
''' Base of the broker messages (FIXML orders, instruments, quantities, balances): fills the
''' properties whose names match an element's attributes (Load) or its leaf child elements
''' (LoadChildren). An enum takes the member whose name is the value or ends in "_" and the value
''' (the wire code, e.g. "2" gives Limit_2, "C" gives Expired_C); values that don't fit are skipped.
''' </summary>
Friend Class BrokerXmlMessage

    Friend Sub Load(ByVal e As XElement)
        If e Is Nothing Then Exit Sub
        For Each at In e.Attributes
            SetValue(at.Name.LocalName, at.Value)
        Next
    End Sub

    Friend Sub LoadChildren(ByVal e As XElement)
        If e Is Nothing Then Exit Sub
        For Each c In e.Elements
            If Not c.HasElements Then SetValue(c.Name.LocalName, c.Value)
        Next
    End Sub

    Private Sub SetValue(ByVal name As String, ByVal value As String)
        Dim p = Me.GetType.GetProperty(name, BindingFlags.Public Or BindingFlags.Instance)
        If p Is Nothing OrElse Not p.CanWrite Then Exit Sub
        Dim t = p.PropertyType
        If t Is GetType(String) Then
            p.SetValue(Me, value, Nothing)
        ElseIf t.IsEnum Then
            Dim n = [Enum].GetNames(t).FirstOrDefault(Function(x) x = value OrElse x.EndsWith("_" & value))
            If n IsNot Nothing Then p.SetValue(Me, [Enum].Parse(t, n), Nothing)
        Else
            Dim d As Decimal
            If Decimal.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                p.SetValue(Me, Convert.ChangeType(d, t, CultureInfo.InvariantCulture), Nothing)
            End If
        End If
    End Sub

End Class
End Namespace
