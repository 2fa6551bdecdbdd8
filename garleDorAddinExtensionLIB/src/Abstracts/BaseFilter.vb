Namespace Abstracts

    ''' <summary>
    ''' The items a list view shows: an item passes IsFiltered when it is the same as one held
    ''' here; the option filters compare underlier, expiration and side with the requests held.
    ''' </summary>
    Public Class BaseFilter
        Inherits List(Of BaseAbstract)

        Public Function IsFiltered(item As Object) As Boolean
            Dim b = TryCast(item, BaseAbstract)
            Return b IsNot Nothing AndAlso Me.Any(Function(f) f IsNot Nothing AndAlso f.IsTheSame(b))
        End Function

        Private Shared Function Underlier(o As Object) As String
            Dim q = TryCast(o, Quote)
            If q IsNot Nothing Then Return If(String.IsNullOrEmpty(q.optionUnderlier), q.symbol, q.optionUnderlier)
            Dim c = TryCast(o, OptionChainSuperBase)
            If c IsNot Nothing Then Return c.symbol
            Return Nothing
        End Function

        ''' <summary>Whether the item belongs to the underlier of an item held here.</summary>
        Public Function FilterByUnderLier(item As Object) As Boolean
            Dim u = Underlier(item)
            Return u IsNot Nothing AndAlso Me.Any(Function(f) CommonShared.StringEquals(Underlier(f), u))
        End Function

        ''' <summary>Whether the chain row has the underlier, expiration and side of a request held here (Both: either side).</summary>
        Public Function FilterByOptionChainTypeAndExpiration(item As Object) As Boolean
            Dim c = TryCast(item, OptionChain)
            If c Is Nothing Then Return False
            Return Me.OfType(Of OptionChainRequest).Any(
                Function(r) c.IsMatch(r.optionUnderlier, r.GetExpiration) AndAlso
                    (r.OptionType = OptionChainBase.EnumchainType.Both OrElse r.OptionType = c.chainType))
        End Function

    End Class

End Namespace
