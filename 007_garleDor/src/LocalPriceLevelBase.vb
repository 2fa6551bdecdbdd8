' Abstract base for price-level addins that derives from PriceLevelBase and receives
' PriceLevelOutput through a protected Process method.
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Enums
Imports garleDor.Abstracts

<Serializable()> Public MustInherit Class LocalPriceLevelBase
    Inherits PriceLevelBase

    Protected Sub Process(ByVal t As PriceLevelOutput) ' ADDIN pro tag
        If t.Data.Any Then
        End If
    End Sub

End Class
