Namespace Abstracts

    ''' <summary>A level-1 snapshot of a quote, kept in a streaming queue, and its figures by type.</summary>
    <Serializable()> Public Class Level1Quote
        Inherits Quote

        Public Enum EnumLevel_1_DataPointType
            Last
            Bid
            Ask
            Mid
            Spread
            Bid_Size
            Ask_Size
            Volume
        End Enum

        Public Property Received As DateTime = Now

        Public Sub New()
        End Sub

        ''' <summary>A snapshot of the quote q's values, received now.</summary>
        Public Sub New(q As Quote)
            If q IsNot Nothing Then CopyFrom(q)
        End Sub

        ''' <summary>When the snapshot was taken (Received).</summary>
        Public Property Created As DateTime
            Get
                Return Received
            End Get
            Set(value As DateTime)
                Received = value
            End Set
        End Property

        Public Function GetDatapoint(e As EnumLevel_1_DataPointType) As Decimal?
            Select Case e
                Case EnumLevel_1_DataPointType.Bid : Return bid
                Case EnumLevel_1_DataPointType.Ask : Return ask
                Case EnumLevel_1_DataPointType.Mid : Return mid
                Case EnumLevel_1_DataPointType.Spread : Return ask - bid
                Case EnumLevel_1_DataPointType.Bid_Size : Return bidSize
                Case EnumLevel_1_DataPointType.Ask_Size : Return askSize
                Case EnumLevel_1_DataPointType.Volume : Return volume
                Case Else : Return lastTrade
            End Select
        End Function

    End Class

End Namespace
