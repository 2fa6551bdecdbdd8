''' <summary>
''' Evaluates one bid/ask metric from a single symbol's quote and emits the configured signal when
''' that metric passes the input's comparison. GetData first validates the
''' BID_Ask_Metric_ComparisonssInput. It then reads the quote, computes the metric chosen by Source,
''' and passes it with Operator, Value_1 and Value_2 to CommonShared.CompareValues. Validation,
''' readiness and comparison failures come back as errors on the output rather than as exceptions.
''' AddinInfo builds its descriptive metadata once, on first access, and reuses it afterwards.
''' </summary>
<Serializable()>
Public NotInheritable Class BID_Ask_Metric_ComparisonssAddin
    Inherits Addin.QuoteSignalBase


    Private _AddinClassInfo As Addin.AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get

            ' The metadata is built on first access and cached in the field, so every later read
            ' returns the same instance.
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New Addin.AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Bid Ask Metric Comparisons"
                    .Description = "Provides multiple methods for comparing BID / ASK related price activity."
                    .UniqueGUID = "EA774A1C-9609-4A51-A755-75A495688B85"
                    .AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy
                    .Released = #12/27/2016#
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Overloads Function GetData(e As BID_Ask_Metric_ComparisonssInput) As Addin.QuoteSignalOutput
        Dim results As New Addin.QuoteSignalOutput

        If Not e.IsValid Then

            ' Any existing errors are replaced by the input's own. If the input reported none, a
            ' generic message is added so that an invalid result never comes back without an
            ' error.
            results.Errors.Clear()
            results.Errors.Add(e.Errors)
            If Not results.Errors.HasErrors Then results.Errors.Add("Check input")
            Return results
        End If

        Dim Quote_1 = e.garleDor.Data.Quote(e.Symbol)


        Dim theCriteria#

        ' When the quote is not ready, no metric is computed and the output carries only the
        ' not-ready error.
        If Quote_1.IsDataReady Then

            Select Case e.Source

                ''' Ratio of bid / ask
                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Over_ASK_Size_Ratio
                    ' A zero divisor returns early with an error instead of producing an infinite
                    ' ratio. For example, bidSize 300 and askSize 100 give 3, while askSize 0
                    ' stops here.
                    If Quote_1.askSize = 0 Then
                        results.Errors.Add("Not valid!")
                        Return results
                    End If
                    theCriteria = Quote_1.bidSize / Quote_1.askSize

                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.ASK_Over_BID_Size_Ratio
                    If Quote_1.bidSize = 0 Then
                        results.Errors.Add("Not valid!")
                        Return results
                    End If
                    theCriteria = Quote_1.askSize / Quote_1.bidSize

                ''' Spread Slippage
                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Minus_ASK_Spread
                    theCriteria = Quote_1.bid - Quote_1.ask

                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Minus_ASK_Spread_Absolute
                    theCriteria = Math.Abs(Quote_1.bid - Quote_1.ask)

                ''' Volume of activity
                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Size_Ratio
                    ' This is the bid side's share of the total displayed size. With bidSize 300
                    ' and askSize 100 it gives 300 / 400 = 0.75, and ASK_Size_Ratio gives the
                    ' complementary 0.25.
                    theCriteria = Quote_1.bidSize / (Quote_1.bidSize + Quote_1.askSize)

                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.ASK_Size_Ratio
                    theCriteria = Quote_1.askSize / (Quote_1.bidSize + Quote_1.askSize)

                '' Volume gap
                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Minus_ASK_Size_Spread
                    theCriteria = Quote_1.bidSize - Quote_1.askSize

                Case BID_Ask_Metric_ComparisonssInput.EnumCriteria.BID_Minus_ASK_Size_Spread_Absolute
                    theCriteria = Math.Abs(Quote_1.bidSize - Quote_1.askSize)


            End Select

            ' Value_2 is passed for every operator, and the operator decides whether it is used.
            ' This matches the form rule that shows Value_2 only when RequiresSecondValue is true.
            Dim conditionMet As Boolean = Abstracts.CommonShared.CompareValues(theCriteria, e.[Operator], e.Value_1, e.Value_2)

            ' A failed comparison leaves SignalType untouched and records an error instead.
            If conditionMet Then
                results.Data.SignalType = e.Signals
            Else
                results.Errors.Add("Not valid!")
            End If

        Else
            results.Errors.Add("Data not ready!")
        End If

        Return results
    End Function

End Class
