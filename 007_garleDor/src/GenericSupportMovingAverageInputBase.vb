' Holds the moving-average settings for signal inputs and tells the input form which fields to
' show. The Kalman-filter tuning fields are the price type, the three minimum variances and the
' prediction flag. They are visible only when the Kalman filter is the chosen average type. Period
' is tied to whether the chosen average needs a period. Subclasses can override both the average
' type and the display rules.
Imports System.ComponentModel.DataAnnotations

<Serializable> _
Public Class GenericSupportMovingAverageInputBase
    Inherits LocalSignalInputBase
    Implements ISupportMovingAveragePlus 
    Implements Interfaces.IGenerateDataFormDisplayRules

#Region " Properties & Variables "

    <Attributes.FormDisplayTrigger()> _
    <Attributes.FormSeparator("Moving Average")> _
    Public Overridable Property Moving_Average_Type As DataHelper.MovingAverageListPlus = DataHelper.MovingAverageListPlus.Sma Implements ISupportMovingAveragePlus.Moving_Average_Type
    Public Property PriceType As Data.HistoricalDataPoint.EnumPricePointType Implements ISupportMovingAveragePlus.PriceType
    Public Property Min_Position_Variance As Decimal = 0.01D Implements ISupportMovingAveragePlus.Min_Position_Variance
    Public Property Min_Velocity_Variance As Decimal = 0.01D Implements ISupportMovingAveragePlus.Min_Velocity_Variance
    Public Property Min_Gain_Variance As Decimal = 0.01D Implements ISupportMovingAveragePlus.Min_Gain_Variance
    Public Property Use_Prediction As Boolean Implements ISupportMovingAveragePlus.Use_Prediction

#End Region

#Region " Methods "

    ''' <summary>
    ''' Builds the rule for the form field named by PropertyName. Only a change of
    ''' Moving_Average_Type fills the show or hide lists, but the two toggle entries at the end are
    ''' added for every property name.
    ''' </summary>
    Public Overridable Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim res As New Rules.DataFormDisplayRule
        Dim param As New List(Of String)
        Select Case PropertyName
            Case NameOf(Me.Moving_Average_Type) 'Price Type is only shown if the kalman filter is selected
                Select Case Me.Moving_Average_Type
                    Case DataHelper.MovingAverageListPlus.Kalman_Filter
                        param.AddRange({NameOf(Me.PriceType), NameOf(Me.Min_Position_Variance), NameOf(Me.Min_Velocity_Variance), NameOf(Me.Min_Gain_Variance), NameOf(Me.Use_Prediction)})
                        res.ShowProperties.AddRange(param)
                    ' Every non-Kalman average type, including the default Sma, hides the same
                    ' five fields that the Kalman case shows.
                    Case Else
                        'hide the rest
                        param.AddRange({NameOf(Me.PriceType), NameOf(Me.Min_Position_Variance), NameOf(Me.Min_Velocity_Variance), NameOf(Me.Min_Gain_Variance), NameOf(Me.Use_Prediction)})
                        res.HideProperties.AddRange(param)
                End Select
        End Select
        'Toggle kalman parameters.
        res.AddToogleType(New List(Of String) From {NameOf(Me.Price_Type)}, Me.Moving_Average_Type <> DataHelper.MovingAverageListPlus.Kalman_Filter)
        res.AddToogleType(New List(Of String) From {NameOf(Me.Period)}, DataHelper.MovingAverageRequiresPeriod(Me.Moving_Average_Type))
        Return res
    End Function

#End Region

#Region " Candle Point Data Setup "

    <Display(Name:="Moving Average Price Type", Description:="Specifies the price type to use for calculating the moving average.")>
    Public Property Price_Type As Data.HistoricalDataPointChain.EmumValueType = Data.HistoricalDataPointChain.EmumValueType.Closing_Price Implements ISupportMovingAveragePlus.Price_Type

    Private _Period As Int32 = 12
    Public Property Period As Int32 Implements ISupportMovingAveragePlus.Period
        Get
            Return Me._Period
        End Get
        Set(value As Int32)
            ' Periods below 1 are stored as 1, so 0 or -5 become 1 and Period stays a positive
            ' count; the default is 12.
            If value < 1 Then value = 1
            Me._Period = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property

#End Region

End Class
