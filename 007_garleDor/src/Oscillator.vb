' Defines two Fisher Transform add-ins, a main line and a trigger line, each with its own input
' type. Both inputs set their price field to Close and their own pen colour in the constructor.
' Both indicators' GetData force the indicator mode and the Historical_Prices target onto the
' input, then hand it to the shared FisherTransformCalculator for the whole calculation.
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Data
Imports TicTacTec.TA.Library

Public NotInheritable Class FisherTriggerIndicatorInput
    Inherits FisherSharedInput
    ''' <summary>
    ''' The override stores Price_Type in its own field and never calls the base property; it
    ''' carries the HidesAtConditionConfiguration and HidesAtChartConfiguration attributes.
    ''' </summary>
    Private _Price_Type As HistoricalDataPoint.EnumPricePointType
    <HidesAtConditionConfiguration, HidesAtChartConfiguration>
    Public Overrides Property Price_Type As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Price_Type
        End Get
        Set(value As HistoricalDataPoint.EnumPricePointType)
            _Price_Type = value
        End Set
    End Property
    Public Sub New()
        ' Goes through the overridden property, so Close lands in _Price_Type.
        Price_Type = HistoricalDataPoint.EnumPricePointType.Close
        ' Dark olive green at width 1 keeps the trigger line apart from the main line's dark
        ' orange.
        MyBase.Period_Color = GetPen(System.Windows.Media.Colors.DarkOliveGreen, 1)
    End Sub
End Class
''' <summary>
''' Its description and chart settings match FisherIndicator, while the GUID and title keep the two
''' add-ins distinct.
''' </summary>
Public NotInheritable Class FisherTriggerIndicator
    Inherits TechnicalBase
    Private _AddinInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New AddinClassInfo
                With _AddinInfo
                    .Title = "[i] Fisher Transform Trigger"
                    .Description = "The Fisher Transform has sharp and distinct turning points that occur in a timely fashion. The resulting peak swings are used to identify price reversals."
                    .UniqueGUID = "47b76694-2632-45c0-83e8-8ff85fc899f7"
                    .Tag = ""
                    .UpdateURLFolder = "http://www.addin-vendor.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.Oscillator
                    .AddinType = AddinClassInfo.EnumAddinType.Customer
                    .Released = New Date(2013, 8, 23)
                    .Version = "1.1"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property
    Public Function GetData(e As FisherTriggerIndicatorInput) As TechnicalOutput
        ' Overwrites these two fields on the caller's input, so anything the caller set there is
        ' ignored and only the trigger output is requested.
        e.FisherIndicator = FisherSharedInput.EnumFisherIndicator.Trigger_Indicator
        e.Transform_Target = FisherSharedInput.EnumFisherTransformTarget.Historical_Prices
        Return Calculations.FisherTransformCalculator.GetData(e)
    End Function
End Class

Public Class FisherInput
    Inherits FisherSharedInput
    ''' <summary>
    ''' Same override pattern as FisherTriggerIndicatorInput, with its own backing field.
    ''' </summary>
    Private _Price_Type As HistoricalDataPoint.EnumPricePointType
    <HidesAtConditionConfiguration, HidesAtChartConfiguration>
    Public Overrides Property Price_Type As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Price_Type
        End Get
        Set(value As HistoricalDataPoint.EnumPricePointType)
            _Price_Type = value
        End Set
    End Property
    Public Sub New()
        Price_Type = HistoricalDataPoint.EnumPricePointType.Close
        MyBase.Period_Color = GetPen(System.Windows.Media.Colors.DarkOrange, 1)
    End Sub
End Class

Public NotInheritable Class FisherIndicator
    Inherits TechnicalBase
    Private _AddinInfo As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New AddinClassInfo
                With _AddinInfo
                    .Title = "[i] Fisher Transform"
                    .Description = "The Fisher Transform has sharp and distinct turning points that occur in a timely fashion. The resulting peak swings are used to identify price reversals."
                    .UniqueGUID = "uCA0F3B5-6we4-4AAD-885A-wB0C57C73334"
                    .Tag = ""
                    .UpdateURLFolder = "http://www.addin-vendor.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.Oscillator
                    .AddinType = AddinClassInfo.EnumAddinType.Customer
                    .Released = New Date(2013, 8, 23)
                    .Version = "1.1"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property
    Public Function GetData(e As FisherInput) As TechnicalOutput
        ' Same as the trigger indicator, except that the mode is Fisher_Indicator.
        e.FisherIndicator = FisherSharedInput.EnumFisherIndicator.Fisher_Indicator
        e.Transform_Target = FisherSharedInput.EnumFisherTransformTarget.Historical_Prices
        Return Calculations.FisherTransformCalculator.GetData(e)
    End Function
End Class
