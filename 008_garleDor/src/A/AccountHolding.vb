Namespace Global.A
''' <summary>
''' A holding of an account (accountholdings/holding): its figures, read from the child elements of
''' the same names, and its instrument.
''' </summary>
Friend Class AccountHolding
    Inherits BrokerXmlMessage

    Public Property costbasis As Decimal
    Public Property marketvalue As Decimal
    Public Property purchaseprice As Decimal
    Public Property qty As Decimal
    Public Property instrument As New FixInstrument

End Class
End Namespace
