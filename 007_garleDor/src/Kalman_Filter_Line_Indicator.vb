' Plots a price series smoothed by a one-dimensional Kalman filter and can derive swing-point
' signals from that line. The input class carries the filter variances, price type, prediction
' switch, time shift and pen, with defaults set in its constructor. GetData and GetDataShared
' fetch the OHLC bars and pass them to GetKalmanFilterLine, which runs the filter bar by bar into
' one output chain. GenerateSwingPointSignals reuses that same output.
Imports garleDor.Data
Imports garleDor.Addin
Imports System.Windows.Media
Imports System.ComponentModel.DataAnnotations
Public NotInheritable Class KalmanFilterLineIndicatorInput : Inherits SignalInput : Implements IKalmanFilterLineInput

    Sub New()
        ' Defaults are median price, variances of 0.01, 0.01 and 3, and a black pen of width 1.
        Me.PriceType = HistoricalDataPoint.EnumPricePointType.Median

        Me.Min_Position_Variance = 0.01D
        Me.Min_Velocity_Variance = 0.01D
        Me.Min_Gain_Variance = 3

        Me.Period_Color = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black), 1)
    End Sub



    <Attributes.HideFormMemberAttribute()>
    Public Property Flag_Color As Color

    Public Property PriceType As HistoricalDataPoint.EnumPricePointType Implements IKalmanFilterLineInput.PriceType

    Public Property Min_Position_Variance As Decimal Implements IKalmanFilterLineInput.Min_Position_Variance
    Public Property Min_Velocity_Variance As Decimal Implements IKalmanFilterLineInput.Min_Velocity_Variance
    Public Property Min_Gain_Variance As Decimal Implements IKalmanFilterLineInput.Min_Gain_Variance


    Public Property Use_Prediction As Boolean Implements IKalmanFilterLineInput.Use_Prediction

    ''' <summary>
    ''' Only the sign of Shift is used: a positive value moves every plotted date one bar interval
    ''' later, a negative one moves it one interval earlier.
    ''' </summary>
    Public Property Shift As Integer

    <Display(Name:="Pen Color", Order:=1000)>
        Public Overloads Property Period_Color As Pen

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property
End Class
Public NotInheritable Class KalmanFilterLineIndicator
    Inherits TechnicalBase
    Implements IGenerateSwingPointSignals(Of KalmanFilterLineIndicatorInput)

    Private _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Kalman Filter Line"
                    .Description = "Technical based on the Kalman Filter"
                    .UniqueGUID = "A4BF977D-B3AC-47D7-AFF9-DA5C7576C2AB"
                    .Tag = ""
                    .UpdateURLFolder = "http://updates.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.OverBar
                    .AddinType = AddinClassInfo.EnumAddinType.Technical_Transform_Series
                    .ChartsMultipleSeries = False
                    .Released = New Date(2016, 11, 8)
                    .Updated = New Date(2018, 8, 21)
                    .Version = "3.0"
                End With
            End If
            Return _Info
        End Get
    End Property

    Public Function GetData(e As KalmanFilterLineIndicatorInput) As TechnicalOutput
        Return GetDataShared(e)
    End Function

    Public Shared Function GetDataShared(e As KalmanFilterLineIndicatorInput) As TechnicalOutput
        Dim Hdc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        Return GetKalmanFilterLine(e, Hdc.Data.ToList)
    End Function

    Public Function GenerateSwingPointSignals(e As KalmanFilterLineIndicatorInput) As SignalOutput Implements IGenerateSwingPointSignals(Of KalmanFilterLineIndicatorInput).GenerateSwingPointSignals
        ' Signals are derived from the same output a chart would draw, so they follow the
        ' Use_Prediction and Shift settings as well.
        Return DataHelper.GenerateSwingPointSignals(Me.GetData(e))
    End Function


    Public Shared Function GetKalmanFilterLine(ByVal e As KalmanFilterLineIndicatorInput, l As List(Of HistoricalDataPoint)) As TechnicalOutput
        Dim Output As New TechnicalOutput()

        ' At least two bars are needed because the bar interval used for the shift is taken from
        ' the first two.
        If l IsNot Nothing AndAlso l.Count > 1 Then

            Dim kalman As New VerySimpleKalman.Kalman1D()
            Dim pointType As HistoricalDataPoint.EnumPricePointType = e.PriceType
            Output.Data.Add(New TechnicalDataChain("Values"))


            ' The filter is seeded with the first bar's chosen price, and that bar is then also
            ' fed through Update in the loop.
            kalman.Reset(e.Min_Position_Variance, e.Min_Velocity_Variance, e.Min_Gain_Variance, 0, l(0).GetPricePointValue(pointType))


            Dim up = e.Use_Prediction

            Dim MoveLengthTicks As Long

            ' The interval comes from the first two bars only, so later gaps in the series do not
            ' change the shift.
            Dim TickDiff As TimeSpan = l(1).Date.Subtract(l(0).Date)
            If e.Shift <> 0 Then
                ' Example: on hourly bars, Shift 5 gives 5 / 5 = 1, a shift of one hour, and Shift
                ' -3 gives minus one hour; with Shift 0 this is skipped and the shift stays at
                ' zero ticks.
                MoveLengthTicks = TickDiff.Ticks * ((e.Shift) / Math.Abs(e.Shift))
            End If

            For Each dp In l

                ' Each bar updates the filter once, in list order, so the filter state carries
                ' from one bar to the next.
                Dim p As Decimal = kalman.Update(dp.GetPricePointValue(pointType), 1)
                If up Then
                    ' With prediction on, the plotted value is the filter's one-step prediction
                    ' made after this bar's update, not the updated value itself.
                    p = kalman.Predicition(1)
                End If

                Output.Data(0).Data.Add(New TechnicalOutputItem(p, dp.Date.AddTicks(MoveLengthTicks)))

            Next
            Output.Data(0).Pen = e.Period_Color
        Else
            Output.Errors.Add("Data not ready!")
        End If



        Return Output
    End Function

End Class
