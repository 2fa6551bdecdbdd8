Namespace Abstracts

    ''' <summary>A quote with a display title and description, read from a market view list element.</summary>
    <Serializable()> Public Class QuotePlus
        Inherits Quote

        Public Property Title As String
        Public Property Description As String

        ''' <summary>The change from the previous close, whose sign colours the market view's row.</summary>
        Public ReadOnly Property change_marker As Decimal
            Get
                Return Change
            End Get
        End Property

        ''' <summary>The last trade, as the market view shows it.</summary>
        Public ReadOnly Property spot As Decimal
            Get
                Return lastTrade
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(e As XElement)
            Load(e)
        End Sub

        ''' <summary>A new last trade or previous close also changes change_marker and spot.</summary>
        Public Overrides Sub NotifyChange(propertyName As String)
            MyBase.NotifyChange(propertyName)
            If propertyName = "lastTrade" OrElse propertyName = "prevClose" Then
                MyBase.NotifyChange("change_marker")
                MyBase.NotifyChange("spot")
            End If
        End Sub

    End Class

End Namespace
