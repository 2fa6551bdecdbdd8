' A sealed, serializable Account subclass that adds nothing beyond calling the Account
' constructor.
Imports garleDor.Model

Namespace Abstracts

    <Serializable()>
    Public NotInheritable Class MarketValueMeter
        Inherits Account

        Public Sub New()
            MyBase.New()

        End Sub


    End Class

End Namespace
