Namespace ION_DataProvider

    ''' <summary>
    ''' Which size of a candle AverageCandleSize measures.
    ''' </summary>
    <Serializable()> Public Class AverageCandleSizeInput : Inherits Addin.TechnicalInput

        Public Enum EnumCandleSizeType
            Candle_Full_Size = 0
            Candle_Body_Size = 1
        End Enum

        Public Property Candle_Size_Type As EnumCandleSizeType

    End Class

End Namespace
