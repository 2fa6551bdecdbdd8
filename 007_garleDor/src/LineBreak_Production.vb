' Draws a line-break line, a stepped line that moves only when a bar's price breaks the range of
' the bar a set number of positions earlier. The input type fixes the price type, the look-back
' and a flag for a second direction series. GetDataShared walks the bars and classifies each as a
' break up, a break down or no break. LoadData appends the steps to the line and direction chains,
' which stay item for item on the same dates.
Imports garleDor.Data
Imports garleDor.Addin
Imports garleDorAddinExtensionLIB.General
Imports System.Windows.Media
Public NotInheritable Class LineBreakIndicatorInput : Inherits GenericTechincalInput

    Sub New()
        Me.Price_Type = Data.HistoricalDataPoint.EnumPricePointType.Close
        Me.Period_Color = MyBase.GetPen(Colors.DarkOrange, 1)
    End Sub

    <Attributes.HidesAtChartConfigurationAttribute(), Attributes.HideFormMemberAttribute()>
    Public Overrides Property Offset As Decimal

    <Attributes.HidesAtChartConfigurationAttribute(), Attributes.HideFormMemberAttribute()>
    Public Overrides Property Period As Integer

    Public Property Price_Type As HistoricalDataPoint.EnumPricePointType


    Private _LookBack As Integer = 3
    Public Property Look_Back As Integer
        Get
            Return _LookBack
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 are clamped to 1, so the bar compared against is always an earlier
            ' one and n - Look_Back in the loop never goes negative.
            If value < 1 Then value = 1
            _LookBack = value
        End Set
    End Property
    ''' <summary>
    ''' Off by default, so only the line chain is returned unless code in this assembly turns it on.
    ''' </summary>
    Friend IncludeDirectionalData As Boolean = False

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Example: symbol ABC with look-back 3 gives "ABC b(3)".
            Return (Me.Symbol & String.Format(" b({0})", Look_Back)).Trim()
        End Get
    End Property
End Class
Public NotInheritable Class LineBreakIndicator
    Inherits TechnicalBase

    Private _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Line Break"
                    .Description = "Line Break are chart line that continue in the same direction until a reversal is warranted. A reversal occurs when the closing price exceeds the high or low of the prior X line(s) as defined by settings"
                    .UniqueGUID = "B5CD645B-B7B3-49AB-AF10-1CF9A80B89F1"
                    .Tag = ""
                    .UpdateURLFolder = "http://updates.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.OverBar
                    .AddinType = AddinClassInfo.EnumAddinType.Technical_Transform_Series
                    .Released = New Date(2013, 11, 7)
                    .Version = "1.0"

                End With
            End If
            Return _Info
        End Get
    End Property

    Public Function GetData(e As LineBreakIndicatorInput) As TechnicalOutput
        Return GetDataShared(e)
    End Function

    Friend Shared Function GetDataShared(e As LineBreakIndicatorInput) As TechnicalOutput

        Dim Hdc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim Output As New TechnicalOutput
        If Hdc.IsDataReady Then
            ' With no more bars than Look_Back there is no pair to compare, and the output then
            ' has neither chains nor errors.
            If Hdc.Data.Count > e.Look_Back Then
                Dim AL_TDC As New TechnicalDataChain("LineBreak Line")
                Dim DirectionTDC As New TechnicalDataChain("LineBreak Direction")

                Dim CP, PHDP As HistoricalDataPoint
                Dim pv As Decimal = 0D
                Dim pc As Decimal = 0D
                Dim pl, ph As Decimal

                ' Example: with Look_Back 3, bar 3 is compared with bar 0, bar 4 with bar 1, and
                ' so on; only that one earlier bar's High and Low form the range.
                For n = e.Look_Back To Hdc.Data.Count - 1
                    PHDP = Hdc.Data(n - e.Look_Back)
                    CP = Hdc.Data(n)

                    ph = PHDP.High
                    pl = PHDP.Low
                    pc = CP.GetPricePointValue(e.Price_Type)

                    ' A price above the earlier High is a break up (1), a price below its Low is a
                    ' break down (-1), and anything else is no break (0).
                    If pc > ph Then

                        LoadData(AL_TDC, DirectionTDC, 1, CP, PHDP, pv)
                        pv = 1

                    ElseIf pc < pl Then

                        LoadData(AL_TDC, DirectionTDC, -1, CP, PHDP, pv)
                        pv = -1
                    Else

                        LoadData(AL_TDC, DirectionTDC, 0, CP, PHDP, pv)
                        pv = 0

                    End If

                Next

                AL_TDC.Pen = e.Period_Color
                DirectionTDC.Pen = e.Period_Color
                Output.Data.Add(AL_TDC)
                If e.IncludeDirectionalData Then Output.Data.Add(DirectionTDC)
            End If

        Else
            Output.Errors.Add("Data not ready!")
        End If
        Hdc = Nothing
        Return Output
    End Function

    Private Shared Sub LoadData(ByVal AL_TDC As TechnicalDataChain, ByVal DirectionTDC As TechnicalDataChain, ByVal dir As Decimal, CP As HistoricalDataPoint, PHDP As HistoricalDataPoint, ByVal PreviousDir As Decimal)
        ' The plotted value is always the Close, whatever Price_Type decided the direction.
        Dim pc As Decimal = CP.Close

        ' The first item has no previous value to hold or step from, so it is the bar's Close even
        ' when there was no break.
        If AL_TDC.Data.Count > 0 Then
            Dim pp As Decimal = AL_TDC.Data(AL_TDC.Data.Count - 1).Value
            ' Before each new value, a copy of the previous value is added at the new date with
            ' direction 0, which draws a vertical step instead of a sloped segment. Example: with
            ' the line at 100 and a bar closing at 105 above the range, (100, date) and then (105,
            ' date) are added.
            If AL_TDC.Data(AL_TDC.Data.Count - 1).Date <> CP.Date Then
                AL_TDC.Data.Add(New TechnicalOutputItem(pp, CP.Date))
                DirectionTDC.Data.Add(New TechnicalOutputItem(0D, CP.Date))
            End If

            ' With no break the line keeps its previous value, so it stays flat until a break
            ' occurs.
            If dir = 0D Then pc = pp

        End If

        AL_TDC.Data.Add(New TechnicalOutputItem(pc, CP.Date))
        DirectionTDC.Data.Add(New TechnicalOutputItem(dir, CP.Date))
    End Sub


End Class
