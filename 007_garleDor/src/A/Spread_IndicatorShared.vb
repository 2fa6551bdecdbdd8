' Builds a spread indicator from two technical series, each fetched either as raw OHLC prices for
' a symbol or from a generic indicator addin picked by a dotted key. GetData calls
' GetDataFromAddin once per side, passing one shared input object that each call modifies. The two
' series are paired by date, hour and minute, each pair becomes one span value through the input's
' GetSpanValue, and the spans can be smoothed over selection windows.
Imports garleDor
Imports garleDor.Addin
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports System.Collections.Concurrent
Imports System.Reflection
Imports garleDor.Attributes

Namespace Global.A

    Friend Class Spread_IndicatorShared
        Public Shared Function GetData(e As Spread_IndicatorSharedInput) As TechnicalOutput
            Dim output As New TechnicalOutput
            ' An invalid input copies its errors into the output, and if none were recorded "Check
            ' input" is added, so an invalid input never returns without an error.
            If e.IsValid = False Then
                output.Errors.Clear()
                output.Errors.Add(e.Errors)
                If output.Errors.HasErrors = False Then
                    output.Errors.Add("Check input")
                End If
                Return output
            End If

            Dim BaseInput As New GenericTechincalInput
            BaseInput.ConnectFrom(e)
            BaseInput.CopyFrom(e)

            Dim Technical1 = GetDataFromAddin(BaseInput, e.Technical_1_Symbol, e.Technical_1_Period, e.Technical_1, e.Technical_1 = Spread_IndicatorSharedInput.SymbolsValueOnly, e.Technical_1_Symbol_Trigger, e)
            If Technical1.HasData = False Then
                output.Errors.Add("technical #1 didn't product data")
                Return output
            End If
            ' GetDataFromAddin wrote technical #1's symbol into BaseInput, so it is reset here;
            ' otherwise technical #2 with no symbol of its own would inherit technical #1's
            ' symbol.
            BaseInput.Symbol = e.Symbol
            Dim Technical2 = GetDataFromAddin(BaseInput, e.Technical_2_Symbol, e.Technical_2_Period, e.Technical_2, e.Technical_2 = Spread_IndicatorSharedInput.SymbolsValueOnly, e.Technical_2_Symbol_Trigger, e)
            If Technical2.HasData = False Then
                output.Errors.Add("technical #2 didn't product data")
                Return output
            End If
            Dim t1Data As List(Of TechnicalOutputItem) = Technical1.Data(0).Data
            Dim t2Data As List(Of TechnicalOutputItem) = Technical2.Data(0).Data
            Dim BaseTotals As New garleDor.Data.HistoricalDataPointChain

            ' Each technical #1 point is paired with the first technical #2 point at the same
            ' date, hour and minute, and unpaired points are dropped; with absolute units, t1 =
            ' 100 and t2 = 105 give a span of 5.
            For Each item In t1Data
                Dim t2 = t2Data.FirstOrDefault(Function(p) CommonShared.IsSameDateHourMinute(p.Date, item.Date))
                Dim t2value As Decimal
                If t2 IsNot Nothing Then
                    t2value = e.GetSpanValue(item.Value, t2.Value)
                    ' The span fills open, high, low and close with volume zero, so the averaging
                    ' below reads it back as the close.
                    BaseTotals.Add(New garleDor.Data.HistoricalDataPoint(t2value, t2value, t2value, t2value, 0, item.Date))
                End If
            Next

            Dim FinalSpanData As New TechnicalDataChain("FinalSpanData")
            'If Use Span average then we go though the data to create selection windows
            If e.Use_Average_Type Then
                Dim selection As List(Of garleDor.Data.HistoricalDataPoint)
                ' Indexes whose selection window is empty are skipped, so FinalSpanData can hold
                ' fewer points than BaseTotals.
                For i = 0 To BaseTotals.Data.Count - 1
                    selection = DataHelper.GetSelectionData(e, BaseTotals, i)
                    If selection.Count > 0 Then
                        Dim total = selection.Select(Function(p) CDbl(p.GetPricePointValue(garleDor.Data.HistoricalDataPoint.EnumPricePointType.Close)))
                        Dim average As Decimal = CDec(DataHelper.CalcAverage(total, e.Average_Type))
                        FinalSpanData.Data.Add(New TechnicalOutputItem(average, BaseTotals.Data(i).Date))
                    End If
                Next
            Else
                'else we get just the base data
                FinalSpanData.Data.AddRange(BaseTotals.Data.Select(Function(p) New TechnicalOutputItem(CDec(p.Close), p.Date)))
            End If

            FinalSpanData.DoNotDisplayOnChart = True
            Technical1.Data(0).Title = "Technical1"
            Technical2.Data(0).Title = "Technical2"
            Technical1.Data(0).Pen = e.Technical_1_Pen
            Technical2.Data(0).Pen = e.Technical_2_Pen
            FinalSpanData.Pen = e.Technical_2_Pen

            output.Data.Clear()
            output.Data.Add(Technical1.Data(0))
            output.Data.Add(Technical2.Data(0))
            output.Data.Add(FinalSpanData)

            e = Nothing

            ' These checks run after output.Data is filled, so an empty span still returns both
            ' source series with the error.
            If BaseTotals.Data.Any = False Then
                output.Errors.Add("Span Data was empty")
                Return output
            End If
            If FinalSpanData.Data.Any = False Then
                output.Errors.Add("Final Span Data was empty")
                Return output
            End If

            Return output
        End Function

        ''' <summary>
        ''' A Nothing or empty Symbol keeps e's current symbol, because VB treats an empty string as
        ''' equal to Nothing, and the chosen symbol is written back into e.
        ''' </summary>
        Friend Shared Function GetDataFromAddin(e As GenericTechincalInput, Symbol As String, Period As Integer, addinKey As String, UseOnlyHistoricaldata As Boolean, x As garleDor.Data.HistoricalDataPoint.EnumPricePointType, i As Spread_IndicatorSharedInput) As TechnicalOutput
            Try
                e.Symbol = CStr(IIf(Symbol = Nothing, e.Symbol, Symbol))
                If UseOnlyHistoricaldata Then

                    Dim PointerInput As New Spread_IndicatorSharedInput
                    PointerInput.CopyFrom(i)
                    PointerInput.Symbol = e.Symbol
                    Dim Data1 = i.garleDor.Data.OHLC(PointerInput)
                    If Data1.IsDataReady Then
                        Return New TechnicalOutput(Data1, x)
                    Else
                        Return New TechnicalOutput
                    End If
                End If

                ' The key's first part names the loader and input types and the second becomes the
                ' tag, so "Wma.Sma" loads garleDor.GenericIndicatorLoaderWma with tag "Sma".
                Dim GenericAddin = DataHelper.LoadAddin(Assembly.GetExecutingAssembly(), "garleDor.GenericIndicatorLoader" & addinKey.Split(".")(0))
                Dim GenericAddinInput = DataHelper.LoadAddin(Assembly.GetExecutingAssembly(), "garleDor.GenericIndicatorInput" & addinKey.Split(".")(0))

                If GenericAddin Is Nothing OrElse GenericAddinInput Is Nothing Then Return New TechnicalOutput

                CType(GenericAddin, GenericTechnicalLoader).AddinInfo.Tag = addinKey.Split(".")(1)
                e.Period = Period
                GenericAddinInput.CopyFrom(e)
                GenericAddinInput.ConnectFrom(e)
                Dim result As TechnicalOutput = GenericAddin.GetData(GenericAddinInput)
                If result Is Nothing Then Return New TechnicalOutput
                Return result
            Catch ex As Exception
            End Try
            Return New TechnicalOutput
        End Function
    End Class

End Namespace
