' Signals when the current price has moved more than a set distance from a pin point price.
' GetData validates the input, fetches the quote and any candle chains the settings need, and
' waits until all of them report ready. The movement size is either a fixed amount or comes from
' GetATR. The pin point is either a past candle's value or the running high or low kept in the
' input's Session between calls.
Imports garleDor.Abstracts

<Serializable()>
Public NotInheritable Class DirectionFinder
    Inherits garleDor.Addin.QuoteSignalBase

    ''' <summary>
    ''' Describes the add-in to the host: display title, description, a fixed identifier, the quote
    ''' signal add-in type and help metadata.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New Addin.AddinClassInfo With {
                .Title = "[i] Direction Finder",
                .Description = "Infers price direction based on various user input criteria.",
                .UniqueGUID = "D00FA15C-0A6A-4AC2-9776-B8D988BDF1F2",
                .AddinType = Addin.AddinClassInfo.EnumAddinType.QuoteSignal,
                .QuickInfoURL = "http://www.vendor.example/Help/Manual/Quote_Signals/Direction_Finder.htm",
                .Released = New DateTime(2017, 3, 1),
                .Version = "1.0.0.0"
            }
        End Get
    End Property


    ''' <summary>
    ''' Copies the input's ATR fields into a constraint settings object and lets DataHelper.GetATR
    ''' compute the size from the given chain.
    ''' </summary>
    Friend Shared Function GetATR(e As garleDor.DirectionFinderInput, h As garleDor.Data.HistoricalDataPointChain) As Decimal
        Return DataHelper.GetATR(New A.ATRBasedConstraintSettings With {.Absolute_Size = e.ATR_Absolute_Size, .Selection_Method = e.ATR_Size_Selection_Method, .ATR_Type = e.ATR_Type, .Average_True_Range_Factor = e.ATR_Factor, .Maximum = e.ATR_Maximum_Size, .Minimum = e.ATR_Minimum_Size}, h)
    End Function

    Public Overloads Function GetData(e As DirectionFinderInput) As Addin.QuoteSignalOutput

        Dim ReturnData As New Addin.QuoteSignalOutput
        ReturnData.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.None

        If e.IsValid Then
            Dim Q As Quote = e.garleDor.Data.Quote(e.Symbol)
            Dim C As Data.HistoricalDataPointChain

            ' Candles are requested only for the candle metric pin source; otherwise C stays
            ' Nothing and the readiness check below skips it.
            If e.Price_Pin_Source = DirectionFinderInput.EnumPinSource.Candle_Metric Then
                C = e.garleDor.Data.OHLC(e.Symbol, e.Candle_Interval, e.Candle_TimeSpan)
            End If

            Dim AverageTrueRange_Chain As Data.HistoricalDataPointChain

            ' The ATR chain is fetched only when the movement size is not a fixed absolute value.
            If e.ATR_Size_Selection_Method <> Enums.EnumATRBasedContraintSelection.Absolute_Size Then
                AverageTrueRange_Chain = e.garleDor.Data.OHLC(e.Symbol, e.ATR_Interval, e.ATR_TimeSpan)
            End If

            If Q.IsDataReady Then
                ' Requires at least Candle_Offset + 2 candles; for example, offset 1 needs three
                ' or more.
                If C Is Nothing OrElse (C.IsDataReady AndAlso e.Candle_Offset + 1 < C.Data.Count) Then
                    If AverageTrueRange_Chain Is Nothing OrElse AverageTrueRange_Chain.IsDataReady Then

                        ' Starts from the pin point stored by the previous call, or zero on the
                        ' first call.
                        Dim PinPoint As Decimal = CDec(e.Session("PinPoint", 0))

                        Dim CurrentPrice As Decimal = Q.GetPriceFromPriceType(e.CurrentPriceSource)
                        Dim MOVEMENT_SIZE As Decimal
                        Dim B As Boolean

                        Select Case e.ATR_Size_Selection_Method
                            Case Enums.EnumATRBasedContraintSelection.Absolute_Size
                                MOVEMENT_SIZE = e.ATR_Absolute_Size
                            Case Else
                                MOVEMENT_SIZE = GetATR(e, AverageTrueRange_Chain)
                        End Select

                        Select Case e.Price_Pin_Source
                            Case DirectionFinderInput.EnumPinSource.Candle_Metric

                                Try
                                    ' Counts back from the newest candle: with 10 candles and
                                    ' offset 2, Skip(7) leaves index 7, the third newest. Any
                                    ' failure gives a zero pin point, which is reported below.
                                    PinPoint = C.Data.Skip(C.Data.Count - (e.Candle_Offset + 1)).FirstOrDefault?.GetPricePointValue(e.Candle_Metric)
                                Catch
                                    PinPoint = 0
                                End Try

                            Case DirectionFinderInput.EnumPinSource.Dynamic_Last_High_Low_Price

                                ' Both extremes default to the current price, so on a first call
                                ' neither test passes and the pin point stays zero.
                                Dim LastHighPinPoint As Decimal = CDec(e.Session("LastHIGHPinPoint", CurrentPrice))
                                Dim LastLowPinPoint As Decimal = CDec(e.Session("LastLowPinPoint", CurrentPrice))

                                PinPoint = 0

                                ' The high test runs second and wins when both hold: low 95, high
                                ' 110, size 3 and price 100 pick 95 and then 110.
                                If CurrentPrice > LastLowPinPoint AndAlso Math.Abs(LastLowPinPoint - CurrentPrice) > MOVEMENT_SIZE Then
                                    PinPoint = LastLowPinPoint
                                End If

                                If CurrentPrice < LastHighPinPoint AndAlso Math.Abs(LastHighPinPoint - CurrentPrice) > MOVEMENT_SIZE Then
                                    PinPoint = LastHighPinPoint
                                End If

                                ' Extremes widen only after the tests, so the current price is
                                ' never compared with itself.
                                LastLowPinPoint = Math.Min(CurrentPrice, LastLowPinPoint)
                                LastHighPinPoint = Math.Max(CurrentPrice, LastHighPinPoint)

                                e.Session("LastLowPinPoint") = LastLowPinPoint
                                e.Session("LastHIGHPinPoint") = LastHighPinPoint

                        End Select

                        ' Stored before the zero checks, so a zero pin point also carries into the
                        ' next call.
                        e.Session("PinPoint") = PinPoint

                        If PinPoint = 0 Then
                            ReturnData.Errors.Add("Pin Point size equals zero. " & e.Price_Pin_Source.ToString)
                            Return ReturnData
                        ElseIf MOVEMENT_SIZE = 0 Then
                            ReturnData.Errors.Add("Movement size equals zero. " & e.ATR_Size_Selection_Method.ToString)
                            Return ReturnData
                        End If

                        ' The move must strictly exceed the size: with pin 100 and size 2, a price
                        ' of 102 fails but 102.01 passes.
                        B = Math.Abs(PinPoint - CurrentPrice) > MOVEMENT_SIZE

                        ReturnData.Data.Value = PinPoint

                        If B Then
                            ' For any other When value the distance test alone decides; pin 100,
                            ' price 97 and size 2 signal for Down but not for Up.
                            Select Case e.When
                                Case DirectionFinderInput.EnumDirection.Up
                                    B = CurrentPrice > PinPoint
                                Case DirectionFinderInput.EnumDirection.Down
                                    B = CurrentPrice < PinPoint
                            End Select
                        End If

                        If B Then ReturnData.Data.SignalType = e.Signals

                        Return ReturnData

                    End If
                End If
            End If

            ReturnData.Errors.Add("Data not ready!")

        Else

            ' Invalid input returns the input's own errors, with a generic message if it has none.
            ReturnData.Errors.Clear()
            ReturnData.Errors.Add(e.Errors)

            If Not ReturnData.Errors.HasErrors Then
                ReturnData.Errors.Add("Check input")
            End If

        End If

        Return ReturnData

    End Function

End Class
