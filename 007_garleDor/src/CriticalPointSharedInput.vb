' Input settings for critical point calculations, adding the observed price point and a tolerance
' to the generic technical input.
Imports garleDor.Attributes
Imports System.ComponentModel.DataAnnotations

Public Class CriticalPointSharedInput
    Inherits GenericTechincalInput

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price to observe when calculating various candlestick data points.")>
    Public Property Point_Type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the accuracy of candlestick calculation of critical points. Higher numbers yield a coarse set of data points, while lower number yield a refined data set.")>
    Public Property Tolerance As Decimal = 0.05D
    ''' <summary>
    ''' Period is re-declared with HideFormMember so it stays off the input form.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Period As Integer
End Class
