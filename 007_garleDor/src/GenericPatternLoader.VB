Imports garleDor.Abstracts
Imports garleDor.Tools

''' <summary>
''' Loads pattern logic programatically from xml definitions
''' </summary>
<Serializable()> Public Class GenericPatternLoader
    Inherits garleDor.Addin.CandleStickPatternBase
    Implements garleDor.Interfaces.IGenerateMulitpleAddins
    Protected AddinBaseName As String = ""
    Private _AddinInfo As garleDor.Addin.AddinClassInfo
    Overrides ReadOnly Property AddinInfo As garleDor.Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New garleDor.Addin.AddinClassInfo
                With _AddinInfo
                    .Title = "GenericPatternIndicator"
                    .Description = "Loads other pattern addins"
                    .UniqueGUID = "9DCFE6F1-1308-4722-816E-9A56BB42ED94"
                    .Tag = ""
                End With
            End If
            
            Return _AddinInfo
        End Get
    End Property

    ''' <summary>
    ''' Provides the input data for the indicator
    ''' </summary>
    ''' <param name="e">GenericPatternInput</param>
    ''' <returns>object</returns>
    Friend Overridable Function GetParameterArray(ByVal e As GenericPatternInput) As Object
        'Must overload in deriving classes.
        Return Nothing
    End Function
    ''' <summary>
    ''' Retrieves the data from the selected indicator
    ''' </summary>
    ''' <param name="e">GenericPatternInput</param>
    ''' <returns>TicTacTec.TA.Library.Core.RetCode</returns>
    Protected Function GetIndicatorData(ByVal e As GenericPatternInput) As TicTacTec.TA.Library.Core.RetCode
        e.OutputData = GetParameterArray(e)               'Retrieve the data the indicator needs
        Return CType(GetType(TicTacTec.TA.Library.Core).InvokeMember(_AddinInfo.Tag, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, Nothing, e.OutputData), TicTacTec.TA.Library.Core.RetCode) 'Execute the TA library code
    End Function
    ''' <summary>
    ''' Implementation of <see cref="IGenerateMulitpleAddins"/>, it links each pattern with the relating addin.xml file
    ''' </summary>
    Public Overridable Function GetDynamicAddinList() As System.Collections.Generic.List(Of Addin.AddinClassInfo) Implements Interfaces.IGenerateMulitpleAddins.GetDynamicAddinList
        Dim tmp_lst As New System.Collections.Generic.List(Of Addin.AddinClassInfo)

        Dim tmp_root As Xml.Linq.XElement
        If Me.AddinBaseName <> Nothing Then
            tmp_root = ToolSet.LoadXML(String.Format("garleDor.GenericIndicator_{0}.XML", AddinBaseName), Me.GetType.Assembly).Element("Addins")
            For Each line In tmp_root.Elements
                Dim tmp_addininfo As New garleDor.Addin.AddinClassInfo
                tmp_addininfo.CopyFrom(Me.AddinInfo)
                tmp_addininfo.Title = ToolSet.LoadAttribute(line, "Title")
                tmp_addininfo.Description = ToolSet.LoadAttribute(line, "Description")
                tmp_addininfo.UniqueGUID = ToolSet.LoadAttribute(line, "UniqueGUID")
                tmp_addininfo.Tag = ToolSet.LoadAttribute(line, "Tag")
                tmp_addininfo.ChartType = ToolSet.LoadAttribute(line, "ChartType", garleDor.Addin.AddinClassInfo.EnumChartType.Series)
                tmp_addininfo.ChartsMultipleSeries = ToolSet.LoadAttribute(line, "ChartsMultipleSeries", False)
                tmp_addininfo.AddinType = ToolSet.LoadAttribute(line, "AddinType", garleDor.Addin.AddinClassInfo.EnumAddinType.CandlePattern)
                If tmp_addininfo.AddinType = Addin.AddinClassInfo.EnumAddinType.CandlePattern Then tmp_lst.Add(tmp_addininfo)
            Next
        End If

        Return tmp_lst
    End Function
    ''' <summary>
    ''' Loads the Title and Description and UniqueGUID per pattern in the dynamic generated items
    ''' </summary>
    Public Overridable Sub InitiateAddinInfo(e As Addin.AddinClassInfo) Implements Interfaces.IGenerateMulitpleAddins.InitiateAddinInfo
        AddinInfo.CopyFrom(e)
    End Sub

    Public Function UsesVersion2() As Boolean
        If AddinInfo.Tag = Nothing Then Return False
        Return AddinInfo.Tag.Contains("_")
    End Function

    Public Function RequiredCandles() As Integer
        Return AddinInfo.Tag.Split("_").LastOrDefault
    End Function

    Protected Function GetPatterns(ByVal e As GenericIndicatorInputCdlMorningStar, h As garleDor.Data.HistoricalDataPointChain) As garleDor.Addin.CandleStickPatternOutput
        Dim tmp_output As New garleDor.Addin.CandleStickPatternOutput

        GetPatterns_Generic(h, RequiredCandles, tmp_output, e.Offset, e.RequestHint)

        Return tmp_output

    End Function

    Protected Function GetPatterns(e As GenericIndicatorInputCdlXSideGap3Methods, h As garleDor.Data.HistoricalDataPointChain) As garleDor.Addin.CandleStickPatternOutput
        Dim tmp_output As New garleDor.Addin.CandleStickPatternOutput

        GetPatterns_Generic(h, RequiredCandles, tmp_output, e.Offset, e.RequestHint)

        Return tmp_output

    End Function

    Private Sub GetPatterns_Generic(DataPoints As Data.HistoricalDataPointChain, required_candles As Integer, candlestick_output As Addin.CandleStickPatternOutput, offset As Integer, RequestHint As garleDor.Addin.InputBase.EnumRequestHint)
        Dim calc_to_candle As Integer = DataPoints.Data.Count - 1
        Dim tmp_pattern As EnumChartPattern = System.Enum.Parse(EnumChartPattern.Cdl2Crows_2.GetType, AddinInfo.Tag)


        Dim calc_from_candle As Integer = required_candles + offset - 1

        For i = calc_from_candle To calc_to_candle

            Dim tmp_values As List(Of garleDor.Data.HistoricalDataPoint) = DataPoints.Data.Skip(i - (required_candles + offset - 1)).Take(required_candles).ToList
            Dim tmp_item As Data.HistoricalDataPoint = DataPoints.Data.ElementAtOrDefault(i)
            If IdentifyCandleStickPattern(tmp_values, tmp_pattern) Then
                candlestick_output.Data.Add(New Addin.CandleStickPatternOutputItem(tmp_item))
            End If
        Next


    End Sub

    Private Function IdentifyCandleStickPattern(Values As System.Collections.Generic.IEnumerable(Of garleDor.Data.HistoricalDataPoint), Pattern As EnumChartPattern) As Boolean
        Select Case Pattern
            Case EnumChartPattern.Outside_Bullish_Last_Bar_2
                Return Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                   Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                   Values.ElementAtOrDefault(1).IsBullish

            Case EnumChartPattern.Outside_Bearish_Last_Bar_2
                Return Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                   Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish

            Case EnumChartPattern.Inside_Bullish_Last_Bar_2
                Return Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish

            Case EnumChartPattern.Inside_Bearish_Last_Bar_2
                Return Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish
            Case EnumChartPattern.Three_Bar_Reversal_Bullish_3
                Return Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(1).Low <= Values.ElementAtOrDefault(2).Low AndAlso _
                    Values.ElementAtOrDefault(1).High < Values.ElementAtOrDefault(2).Close
            Case EnumChartPattern.Three_Bar_Reversal_Bearish_3
                Return Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(1).High >= Values.ElementAtOrDefault(2).High AndAlso _
                    Values.ElementAtOrDefault(1).Low > Values.ElementAtOrDefault(2).Close
            Case EnumChartPattern.Exhaustion_Bars_Bullish_2
                Return IdentifyCandleStickPattern(Values, EnumChartPattern.CdlGapDown_2) AndAlso _
                       Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Open AndAlso _
                       Values.ElementAtOrDefault(1).Open < Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.Exhaustion_Bars_Bearish_2
                Return IdentifyCandleStickPattern(Values, EnumChartPattern.CdlGapUp_2) AndAlso _
                       Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).Close AndAlso _
                       Values.ElementAtOrDefault(1).Open > Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.Key_Bullish_Reversal_Bars_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                        Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Open AndAlso _
                        Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).Close

            Case EnumChartPattern.Key_Bearish_Reversal_Bars_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                       Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).Open AndAlso _
                        Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.Bullish_Reversal_Bars_2
                Return Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low
            Case EnumChartPattern.Bearish_Reversal_Bars_2
                Return Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High
            Case EnumChartPattern.CdlBreakoutBody_2
                Return Values.ElementAtOrDefault(1).Close > Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistanceLine))
            Case EnumChartPattern.CdlBreakoutBody_3
                Return IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlBreakoutBody_2) AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlBreakoutBody_2)
            Case EnumChartPattern.CdlBreakdownBody_2
                Return Values.ElementAtOrDefault(1).Close < Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.LowerSupport))
            Case EnumChartPattern.CdlBreakdownBody_3
                Return IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlBreakdownBody_2) AndAlso _
                   IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlBreakdownBody_2)
            Case EnumChartPattern.CdlMatHoldBullish_5
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                        Values.ElementAtOrDefault(4).IsBullish AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2) AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2), Values.ElementAtOrDefault(3)}, EnumChartPattern.Cdl3BlackCrows_3) _
                            AndAlso Values.ElementAtOrDefault(4).Close > Values.Take(4).Max(Function(o) o.High)
            Case EnumChartPattern.CdlMatHoldBearish_5
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                        Values.ElementAtOrDefault(4).IsBearish AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2) AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2), Values.ElementAtOrDefault(3)}, EnumChartPattern.Cdl3WhiteSoldiers_3) _
                            AndAlso Values.ElementAtOrDefault(4).Close < Values.Take(4).Min(Function(o) o.Low)
            Case EnumChartPattern.CdlMorningStar_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                      Values.ElementAtOrDefault(2).IsBullish AndAlso _
                      (Values.ElementAtOrDefault(1).BodySize * 3 < Values.ElementAtOrDefault(0).BodySize) AndAlso _
                      (Values.ElementAtOrDefault(1).BodySize * 3 < Values.ElementAtOrDefault(2).BodySize) AndAlso _
                      IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlMorningDojiStar_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                       Values.ElementAtOrDefault(2).IsBullish AndAlso _
                       Values.ElementAtOrDefault(1).Close < Values.ElementAtOrDefault(0).Close AndAlso _
                       IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                       IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlEveningStar_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                       Values.ElementAtOrDefault(2).IsBearish AndAlso _
                       (Values.ElementAtOrDefault(1).BodySize * 3 < Values.ElementAtOrDefault(0).BodySize) AndAlso _
                       (Values.ElementAtOrDefault(1).BodySize * 3 < Values.ElementAtOrDefault(2).BodySize) AndAlso _
                       IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlEveningDojiStar_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                        Values.ElementAtOrDefault(2).IsBearish AndAlso _
                        Values.ElementAtOrDefault(1).Close > Values.ElementAtOrDefault(0).Close AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                        IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlDarkCloudCoverBearish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).Close < Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance)) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlDarkCloudCoverBullish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    (Values.ElementAtOrDefault(1).Close > Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance))) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlAbandonedBabyBullish_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                     Values.ElementAtOrDefault(2).IsBullish AndAlso _
                     Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(1).FullSize * 2) AndAlso _
                     Values.ElementAtOrDefault(2).BodySize > (Values.ElementAtOrDefault(1).FullSize * 2) AndAlso _
                     IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                     IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlAbandonedBabyBearish_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                     Values.ElementAtOrDefault(2).IsBearish AndAlso _
                     Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(1).FullSize * 2) AndAlso _
                     Values.ElementAtOrDefault(2).BodySize > (Values.ElementAtOrDefault(1).FullSize * 2) AndAlso _
                     IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                     IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlUnique3RiverBullish_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                  Values.ElementAtOrDefault(1).IsBearish AndAlso _
                  Values.ElementAtOrDefault(2).IsBullish AndAlso _
                  Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Open AndAlso _
                  Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                  Values.ElementAtOrDefault(2).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                  Values.ElementAtOrDefault(2).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                  Values.ElementAtOrDefault(2).Open < Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.CdlTristar_3
                Return IdentifyCandleStickPattern({Values.ElementAtOrDefault(0)}, EnumChartPattern.CdlDoji_1) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlDoji_1)
            Case EnumChartPattern.CdlStickSandwhichBullish_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(2).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).Open AndAlso _
                    Values.ElementAtOrDefault(1).Low > Values.ElementAtOrDefault(0).Low AndAlso _
                    Values.ElementAtOrDefault(2).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Close = Values.ElementAtOrDefault(2).Close AndAlso _
                    Values.ElementAtOrDefault(2).Close < Values.ElementAtOrDefault(1).Low
            Case EnumChartPattern.CdlStickSandwhichBearish_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(2).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).Open AndAlso _
                    Values.ElementAtOrDefault(1).Low < Values.ElementAtOrDefault(0).Low AndAlso _
                    Values.ElementAtOrDefault(2).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Close = Values.ElementAtOrDefault(2).Close AndAlso _
                    Values.ElementAtOrDefault(2).Open < Values.ElementAtOrDefault(1).Low
            Case EnumChartPattern.CdlStalledPatternBullish_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                   Values.ElementAtOrDefault(1).IsBullish AndAlso _
                   Values.ElementAtOrDefault(2).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(2).BodySize * 3) AndAlso _
                    Values.ElementAtOrDefault(1).BodySize > (Values.ElementAtOrDefault(2).BodySize * 3)
            Case EnumChartPattern.CdlStalledPatternBearish_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish AndAlso _
                   Values.ElementAtOrDefault(2).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(2).BodySize * 3) AndAlso _
                    Values.ElementAtOrDefault(1).BodySize > (Values.ElementAtOrDefault(2).BodySize * 3)
            Case EnumChartPattern.CdlSpinningTop_1
                Return Values.ElementAtOrDefault(0).HasBodyPercentage(0.01, 0.4, CommonShared.EnumOperatorTypes.Between) AndAlso _
                   CommonShared.CompareValues(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance), CommonShared.EnumOperatorTypes.Between, Values.ElementAtOrDefault(0).Open, Values.ElementAtOrDefault(0).Close)
            Case EnumChartPattern.CdlShootingStarBullish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(1).BodySize * 2) AndAlso _
                    Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).High AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlHammerTop_1) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlShootingStarBearish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).BodySize > (Values.ElementAtOrDefault(1).BodySize * 2) AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).Low AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlHammerBottom_1) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlPiercingBullish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).Close > Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance)) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlPiercingBearish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    (Values.ElementAtOrDefault(1).Close < Convert.ToDouble(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance))) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlMarubozu_1
                Return Values.ElementAtOrDefault(0).TopTail = 0 AndAlso _
                    Values.ElementAtOrDefault(0).BottomTail = 0
            Case EnumChartPattern.CdlLadderBottomBullish_5
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(4).IsBullish AndAlso _
                    (Values.ElementAtOrDefault(4).Close > Values.ElementAtOrDefault(2).High) AndAlso _
                    IdentifyCandleStickPattern(Values.Take(4), EnumChartPattern.TrendingDown_X)
            Case EnumChartPattern.CdlLadderBottomBearish_5
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(4).IsBearish AndAlso _
                    (Values.ElementAtOrDefault(4).Close < Values.ElementAtOrDefault(2).Low) AndAlso _
                    IdentifyCandleStickPattern(Values.Take(4), EnumChartPattern.TrendingUp_X)
            Case EnumChartPattern.CdlKickingBullish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlKickingBearish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlInvertedHammer_1
                Return Values.ElementAtOrDefault(0).HasBottomTailPercentage(0.02, CommonShared.EnumOperatorTypes.Under) AndAlso _
                    Values.ElementAtOrDefault(0).HasBodyPercentage(0.09, 0.31, CommonShared.EnumOperatorTypes.Between)
            Case EnumChartPattern.CdlInNeckBullish_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(2).IsBullish AndAlso _
                    Values.ElementAtOrDefault(2).Close > Values.ElementAtOrDefault(1).High AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2)
            Case EnumChartPattern.CdlInNeckBearish_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(1).IsBullish AndAlso _
                   Values.ElementAtOrDefault(2).IsBearish AndAlso _
                   Values.ElementAtOrDefault(2).Close < Values.ElementAtOrDefault(1).Low AndAlso _
                   IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2)
            Case EnumChartPattern.CdlIdentical3Crows_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish AndAlso _
                   Values.ElementAtOrDefault(2).IsBearish AndAlso _
                   Values.ElementAtOrDefault(0).Close = Values.ElementAtOrDefault(1).Open AndAlso _
                   Values.ElementAtOrDefault(1).Close = Values.ElementAtOrDefault(2).Open
            Case EnumChartPattern.CdlHomingPigeonBull_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Open > Values.ElementAtOrDefault(1).Open AndAlso _
                    Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.CdlHomingPigeonBear_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Open < Values.ElementAtOrDefault(1).Open AndAlso _
                    Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close
            Case EnumChartPattern.CdlHikkakeBUll_4
                Return (Values.ElementAtOrDefault(3).IsBullish AndAlso (Values.ElementAtOrDefault(3).Close > Values.Take(3).Max(Function(o) o.Low)) _
                    AndAlso IdentifyCandleStickPattern(Values.Take(3), EnumChartPattern.TrendingDown_X))
            Case EnumChartPattern.CdlHikkakeBear_4
                Return (Values.ElementAtOrDefault(3).IsBearish AndAlso (Values.ElementAtOrDefault(3).Close < Values.Take(3).Min(Function(o) o.Low)) _
                    AndAlso IdentifyCandleStickPattern(Values.Take(3), EnumChartPattern.TrendingUp_X))


            Case EnumChartPattern.TrendingUp_X
                Return Values.First.Low < Values.Last.Low AndAlso _
                    Values.First.High < Values.Last.High
            Case EnumChartPattern.TrendingDown_X
                Return Values.First.Low > Values.Last.Low AndAlso _
                    Values.First.High > Values.Last.High
            Case EnumChartPattern.CdlHignWave_1
                Return Values.ElementAtOrDefault(0).HasBodyPercentage(0.01, 0.5, CommonShared.EnumOperatorTypes.Between) AndAlso _
                   CommonShared.CompareValues(Values.ElementAtOrDefault(0).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.UpperResistance), CommonShared.EnumOperatorTypes.Between, Values.ElementAtOrDefault(0).Open, Values.ElementAtOrDefault(0).Close)
                       
            Case EnumChartPattern.CdlHaramiCrossBull_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).BodySize > Values.ElementAtOrDefault(1).FullSize AndAlso _
                    Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Open < Values.ElementAtOrDefault(1).Low AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1)
            Case EnumChartPattern.CdlHaramiCrossBear_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                      Values.ElementAtOrDefault(1).IsBearish AndAlso _
                      Values.ElementAtOrDefault(0).BodySize > Values.ElementAtOrDefault(1).FullSize AndAlso _
                      Values.ElementAtOrDefault(0).Open > Values.ElementAtOrDefault(1).High AndAlso _
                      Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Low AndAlso _
                      IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1)
            Case EnumChartPattern.CdlMatchingLow_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                       Values.ElementAtOrDefault(1).IsBearish AndAlso _
                       Values.ElementAtOrDefault(0).Low = Values.ElementAtOrDefault(1).Close AndAlso _
                       Values.ElementAtOrDefault(0).Close = Values.ElementAtOrDefault(1).Low AndAlso _
                       Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High
            Case EnumChartPattern.CdlHaramiBull_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low < Values.ElementAtOrDefault(1).Low AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(2), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlEngulfingR_2)
            Case EnumChartPattern.CdlHaramiBear_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                       Values.ElementAtOrDefault(1).IsBullish AndAlso _
                       Values.ElementAtOrDefault(0).High > Values.ElementAtOrDefault(1).High AndAlso _
                       Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                       IdentifyCandleStickPattern({Values.ElementAtOrDefault(2), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlEngulfingR_2)
            Case EnumChartPattern.CdlHangingManBull_3
                Return IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapDown_2) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlGapUp_2) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlHammerBottom_1)
            Case EnumChartPattern.CdlHangingManBear_3
                Return IdentifyCandleStickPattern({Values.ElementAtOrDefault(0), Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlGapUp_2) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1), Values.ElementAtOrDefault(2)}, EnumChartPattern.CdlGapDown_2) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlHammerTop_1)
            Case EnumChartPattern.CdlGapUp_2
                Return Values.ElementAtOrDefault(1).Open > Values.ElementAtOrDefault(0).High
            Case EnumChartPattern.CdlGapDown_2
                Return Values.ElementAtOrDefault(1).Open < Values.ElementAtOrDefault(0).Low
            Case EnumChartPattern.CdlHammerTop_1
                Return Values.ElementAtOrDefault(0).HasTopTailPercentage(0.01, CommonShared.EnumOperatorTypes.Under) AndAlso _
                    Values.ElementAtOrDefault(0).HasBodyPercentage(0.7, CommonShared.EnumOperatorTypes.Under)
            Case EnumChartPattern.CdlHammerBottom_1
                Return Values.ElementAtOrDefault(0).HasBottomTailPercentage(0.01, CommonShared.EnumOperatorTypes.Under) AndAlso _
                    Values.ElementAtOrDefault(0).HasBodyPercentage(0.7, CommonShared.EnumOperatorTypes.Under)
            Case EnumChartPattern.CdlHammerBull_1
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0)}, EnumChartPattern.CdlHammerTop_1)
            Case EnumChartPattern.CdlHammerBear_1
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(0)}, EnumChartPattern.CdlHammerTop_1)
            Case EnumChartPattern.CdlGravestoneDojiBull_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).Close >= Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).HasBodyPercentage(0.8, CommonShared.EnumOperatorTypes.Over) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                    Values.ElementAtOrDefault(1).HasBottomTailPercentage(0.02, CommonShared.EnumOperatorTypes.Under)
            Case EnumChartPattern.CdlGravestoneDojiBear_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish AndAlso _
                   Values.ElementAtOrDefault(0).Close <= Values.ElementAtOrDefault(1).Close AndAlso _
                   Values.ElementAtOrDefault(0).HasBodyPercentage(0.8, CommonShared.EnumOperatorTypes.Over) AndAlso _
                   IdentifyCandleStickPattern({Values.ElementAtOrDefault(1)}, EnumChartPattern.CdlDoji_1) AndAlso _
                   Values.ElementAtOrDefault(1).HasBottomTailPercentage(0.02, CommonShared.EnumOperatorTypes.Under)
            Case EnumChartPattern.CdlDragonflyDojiBullish_4
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(2).IsBearish AndAlso _
                    Values.ElementAtOrDefault(3).IsBullish AndAlso _
                    Values.ElementAtOrDefault(3).Close >= (Values.ElementAtOrDefault(3).High - (Convert.ToDouble(Values.ElementAtOrDefault(3).FullSize) * 0.25)) AndAlso _
                    IdentifyCandleStickPattern({Values.ElementAtOrDefault(3)}, EnumChartPattern.CdlDoji_1)
            Case EnumChartPattern.CdlDragonflyDojiBearish_4
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                  Values.ElementAtOrDefault(1).IsBullish AndAlso _
                  Values.ElementAtOrDefault(2).IsBullish AndAlso _
                  Values.ElementAtOrDefault(3).IsBearish AndAlso _
                  Values.ElementAtOrDefault(3).Close <= (Values.ElementAtOrDefault(3).Low + (Convert.ToDouble(Values.ElementAtOrDefault(3).FullSize) * 0.25)) AndAlso _
                  IdentifyCandleStickPattern({Values.ElementAtOrDefault(3)}, EnumChartPattern.CdlDoji_1)
            Case EnumChartPattern.CdlDojiStarBullish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                Values.ElementAtOrDefault(1).IsBearish AndAlso _
                Values.ElementAtOrDefault(1).Open = Values.ElementAtOrDefault(0).Close AndAlso _
                Convert.ToDouble(Values.ElementAtOrDefault(1).FullSize) <= (Convert.ToDouble(Values.ElementAtOrDefault(0).FullSize) * 0.5)

            Case EnumChartPattern.CdlDojiStarBearish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).Open = Values.ElementAtOrDefault(0).Close AndAlso _
                    Convert.ToDouble(Values.ElementAtOrDefault(1).FullSize) <= (Convert.ToDouble(Values.ElementAtOrDefault(0).FullSize) * 0.5)
            Case EnumChartPattern.CdlDoji_1
                Return Values.ElementAtOrDefault(0).HasBodyPercentage(0.02, CommonShared.EnumOperatorTypes.Under)
            Case EnumChartPattern.CdlCounterAttackBullish_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).Close >= Values.ElementAtOrDefault(0).Close AndAlso _
                    (Convert.ToDouble(Values.ElementAtOrDefault(0).FullSize) * 0.8) <= Convert.ToDouble(Values.ElementAtOrDefault(1).FullSize)

            Case EnumChartPattern.CdlCounterAttackBearish_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).Close <= Values.ElementAtOrDefault(0).Close AndAlso _
                    (Convert.ToDouble(Values.ElementAtOrDefault(0).FullSize) * 0.8) <= Convert.ToDouble(Values.ElementAtOrDefault(1).FullSize)
            Case EnumChartPattern.CdlClosingMarubozu_1
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(0).Close = Values.ElementAtOrDefault(0).Low AndAlso _
                   Values.ElementAtOrDefault(0).HasBodyPercentage(0.9, CommonShared.EnumOperatorTypes.Over)
            Case EnumChartPattern.CdlBreakaway_5
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish AndAlso _
                   Values.ElementAtOrDefault(2).IsBearish AndAlso _
                   Values.ElementAtOrDefault(3).IsBearish AndAlso _
                   Values.ElementAtOrDefault(4).IsBullish AndAlso _
                   Values.ElementAtOrDefault(0).BodySize / 2 > Values.ElementAtOrDefault(1).BodySize AndAlso _
                   Values.ElementAtOrDefault(0).BodySize / 2 > Values.ElementAtOrDefault(2).BodySize AndAlso _
                   Values.ElementAtOrDefault(0).BodySize / 2 > Values.ElementAtOrDefault(3).BodySize AndAlso _
                   Values.ElementAtOrDefault(4).Close > Values.ElementAtOrDefault(0).Close AndAlso _
                   Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close AndAlso _
                   Values.ElementAtOrDefault(1).Close > Values.ElementAtOrDefault(2).Close AndAlso _
                   Values.ElementAtOrDefault(2).Close > Values.ElementAtOrDefault(3).Close AndAlso _
                   Values.ElementAtOrDefault(4).Open < Values.ElementAtOrDefault(1).Open
            Case EnumChartPattern.CdlAdvanceBlock_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                   Values.ElementAtOrDefault(1).IsBullish AndAlso _
                   Values.ElementAtOrDefault(2).IsBullish AndAlso _
                   Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                   Values.ElementAtOrDefault(1).Close < Values.ElementAtOrDefault(2).Close AndAlso _
                   Values.ElementAtOrDefault(1).TopTail > Values.ElementAtOrDefault(2).TopTail AndAlso _
                   CommonShared.CompareValues(Values.ElementAtOrDefault(0).Close, CommonShared.EnumOperatorTypes.Between, Values.ElementAtOrDefault(1).Open, Values.ElementAtOrDefault(1).Close) AndAlso _
                   CommonShared.CompareValues(Values.ElementAtOrDefault(1).Close, CommonShared.EnumOperatorTypes.Between, Values.ElementAtOrDefault(2).Open, Values.ElementAtOrDefault(2).Close)
            Case EnumChartPattern.CdlBeltHold_1
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).HasBodyPercentage(0.9, CommonShared.EnumOperatorTypes.Over)
            Case EnumChartPattern.Cdl3BlackCrows_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                  Values.ElementAtOrDefault(1).IsBearish AndAlso _
                  Values.ElementAtOrDefault(2).IsBearish AndAlso _
                  Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close AndAlso _
                  Values.ElementAtOrDefault(1).Close > Values.ElementAtOrDefault(2).Close AndAlso _
                  Values.ElementAtOrDefault(0).Open > Values.ElementAtOrDefault(1).Open AndAlso _
                  Values.ElementAtOrDefault(1).Open > Values.ElementAtOrDefault(2).Open
            Case EnumChartPattern.Cdl3StarsInSouth_3
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                   Values.ElementAtOrDefault(1).IsBearish AndAlso _
                   Values.ElementAtOrDefault(2).IsBearish AndAlso _
                   Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close AndAlso _
                   Values.ElementAtOrDefault(1).Close > Values.ElementAtOrDefault(2).Close AndAlso _
                   Values.ElementAtOrDefault(0).Low <= Values.ElementAtOrDefault(1).Low AndAlso _
                   Values.ElementAtOrDefault(1).Low <= Values.ElementAtOrDefault(2).Low
            Case EnumChartPattern.Cdl3Inside_3
                Return IdentifyCandleStickPattern(Values.Take(2).Reverse, EnumChartPattern.CdlEngulfingL_2) AndAlso _
                       IdentifyCandleStickPattern(Values.Skip(1).Take(2), EnumChartPattern.Cdl2Crows_2)
            Case EnumChartPattern.Cdl3Outside_3
                Return IdentifyCandleStickPattern(Values.Take(2), EnumChartPattern.CdlEngulfingL_2) AndAlso _
                    IdentifyCandleStickPattern(Values.Skip(1).Take(2), EnumChartPattern.Cdl2Soldiers_2)
            Case EnumChartPattern.Cdl3LineStrikeBull_4
                Return Values.ElementAtOrDefault(3).IsBearish AndAlso _
                    IdentifyCandleStickPattern(Values.Take(3), EnumChartPattern.Cdl3WhiteSoldiers_3) AndAlso _
                    Values.ElementAtOrDefault(3).Close >= Values.ElementAtOrDefault(0).Open AndAlso _
                    Values.ElementAtOrDefault(3).Open > Convert.ToDouble(Values.ElementAtOrDefault(2).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.Close))
            Case EnumChartPattern.Cdl3LineStrikeBear_4
                Return Values.ElementAtOrDefault(3).IsBullish AndAlso _
                    IdentifyCandleStickPattern(Values.Take(3), EnumChartPattern.Cdl3BlackCrows_3) AndAlso _
                    Values.ElementAtOrDefault(3).Close >= Values.ElementAtOrDefault(0).Open AndAlso _
                    Values.ElementAtOrDefault(3).Open < Convert.ToDouble(Values.ElementAtOrDefault(2).GetPricePointValue(Data.HistoricalDataPoint.EnumPricePointType.Close))

            Case EnumChartPattern.CdlEngulfingL_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(0).Open < Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Open

            Case EnumChartPattern.CdlEngulfingR_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).High < Values.ElementAtOrDefault(1).High AndAlso _
                    Values.ElementAtOrDefault(0).Low > Values.ElementAtOrDefault(1).Low AndAlso _
                    Values.ElementAtOrDefault(0).Open > Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Open

            Case EnumChartPattern.Cdl3WhiteSoldiers_3
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                Values.ElementAtOrDefault(1).IsBullish AndAlso _
                Values.ElementAtOrDefault(2).IsBullish AndAlso _
                Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                Values.ElementAtOrDefault(1).Close < Values.ElementAtOrDefault(2).Close AndAlso _
                Values.ElementAtOrDefault(0).Open < Values.ElementAtOrDefault(1).Open AndAlso _
                Values.ElementAtOrDefault(1).Open < Values.ElementAtOrDefault(2).Open
            Case EnumChartPattern.Cdl2Crows_2
                Return Values.ElementAtOrDefault(0).IsBearish AndAlso _
                    Values.ElementAtOrDefault(1).IsBearish AndAlso _
                    Values.ElementAtOrDefault(0).Close > Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).Open > Values.ElementAtOrDefault(1).Open
            Case EnumChartPattern.Cdl2Soldiers_2
                Return Values.ElementAtOrDefault(0).IsBullish AndAlso _
                    Values.ElementAtOrDefault(1).IsBullish AndAlso _
                    Values.ElementAtOrDefault(0).Close < Values.ElementAtOrDefault(1).Close AndAlso _
                    Values.ElementAtOrDefault(0).Open < Values.ElementAtOrDefault(1).Open
            Case Else
                Return False
        End Select
    End Function

    Public Enum EnumChartPattern
        NoneSet
        Cdl3BlackCrows_3
        Cdl3StarsInSouth_3
        Cdl3Inside_3
        Cdl3Outside_3
        Cdl3WhiteSoldiers_3
        Cdl2Crows_2
        Cdl2Soldiers_2
        CdlEngulfingL_2
        CdlEngulfingR_2
        Cdl3LineStrikeBull_4
        Cdl3LineStrikeBear_4
        CdlBeltHold_1
        CdlAdvanceBlock_3
        CdlBreakaway_5
        CdlBreakoutBody_2
        CdlBreakoutBody_3
        CdlClosingMarubozu_1
        CdlCounterAttackBullish_2
        CdlCounterAttackBearish_2
        CdlDoji_1
        CdlDojiStarBullish_2
        CdlDojiStarBearish_2
        CdlDragonflyDojiBullish_4
        CdlDragonflyDojiBearish_4
        CdlGravestoneDojiBull_2
        CdlGravestoneDojiBear_2
        CdlHammerTop_1
        CdlHammerBottom_1
        CdlHammerBull_1
        CdlHammerBear_1
        CdlGapUp_2
        CdlGapDown_2
        CdlHangingManBull_3
        CdlHangingManBear_3
        CdlHaramiBull_3
        CdlHaramiBear_3
        CdlMatchingLow_2
        CdlHaramiCrossBull_2
        CdlHaramiCrossBear_2
        CdlHignWave_1
        CdlHikkakeBUll_4
        CdlHikkakeBear_4
        CdlHomingPigeonBull_2
        CdlHomingPigeonBear_2
        CdlIdentical3Crows_3
        CdlInNeckBullish_3
        CdlInNeckBearish_3
        CdlInvertedHammer_1
        CdlKickingBullish_2
        CdlKickingBearish_2
        CdlLadderBottomBullish_5
        CdlLadderBottomBearish_5
        CdlPiercingBullish_2
        CdlPiercingBearish_2
        CdlMarubozu_1
        CdlShootingStarBullish_2
        CdlShootingStarBearish_2
        CdlSpinningTop_1
        CdlStalledPatternBullish_3
        CdlStalledPatternBearish_3
        CdlStickSandwhichBullish_3
        CdlStickSandwhichBearish_3
        CdlAbandonedBabyBullish_3
        CdlAbandonedBabyBearish_3
        CdlDarkCloudCoverBearish_2
        CdlDarkCloudCoverBullish_2
        CdlEveningDojiStar_3
        CdlEveningStar_3
        CdlTristar_3
        CdlUnique3RiverBullish_3
        CdlMorningDojiStar_3
        CdlMorningStar_3
        CdlMatHoldBullish_5
        CdlMatHoldBearish_5
        TrendingUp_X
        TrendingDown_X
        CdlBreakdownBody_2
        CdlBreakdownBody_3

        Bullish_Reversal_Bars_2
        Bearish_Reversal_Bars_2

        Key_Bullish_Reversal_Bars_2
        Key_Bearish_Reversal_Bars_2

        Exhaustion_Bars_Bullish_2
        Exhaustion_Bars_Bearish_2

        Three_Bar_Reversal_Bullish_3
        Three_Bar_Reversal_Bearish_3

        Inside_Bullish_Last_Bar_2
        Inside_Bearish_Last_Bar_2

        Outside_Bullish_Last_Bar_2
        Outside_Bearish_Last_Bar_2

    End Enum


End Class
