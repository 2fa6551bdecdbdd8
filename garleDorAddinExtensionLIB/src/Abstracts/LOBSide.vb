Namespace Abstracts

    ''' <summary>One price level of one side of a limit order book: price and size.</summary>
    <Serializable()> Public Class LOBSide
        Inherits BaseAbstract

        Public Enum EnumLOBSideType
            None
            Bid
            Ask
        End Enum

        Public Property SideType As EnumLOBSideType
        Public Property Price As Decimal
        Public Property Size As Long

        Public Sub New()
        End Sub

        Public Sub New(SideType As EnumLOBSideType, Price As Decimal, Size As Long)
            Me.SideType = SideType
            Me.Price = Price
            Me.Size = Size
        End Sub

    End Class

End Namespace
