Namespace Abstracts
    ''' <summary>
    ''' Shared by the lines of one options order form: a line that changes a value (symbol, order
    ''' type, put/call, quantity, expiration, strike) announces it here, and every line hears it
    ''' and applies its own rules for that target. IsBusy is set while a line applies values taken
    ''' from another, so that the change is not announced again.
    ''' </summary>
    Public NotInheritable Class OptionOrderLineManager

        Public Event OnDataChanged(ByVal e As OptionOrderLine, ByVal Target As OptionConfigurationLegRuleBase.EnumTarget)

        Public Property IsBusy As Boolean

        Public Sub NotifyDataChanged(ByVal e As OptionOrderLine, ByVal Target As OptionConfigurationLegRuleBase.EnumTarget)
            RaiseEvent OnDataChanged(e, Target)
        End Sub

    End Class
End Namespace
