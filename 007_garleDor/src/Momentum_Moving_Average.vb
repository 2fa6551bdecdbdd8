' Builds buy and sell signals from a moving average of candle-to-candle momentum.
' MomentumMovingAverageInput holds the average type, period and price type. It also tells the data
' form when the Period field applies. GetData turns each adjacent pair of candles into a synthetic
' momentum bar and averages those bars with DataHelper. It then maps each averaged value back to
' the real candle with the same date. A value above zero becomes a buy and a value below zero
' becomes a sell.
Imports garleDor.Addin
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations

<Serializable()> Public NotInheritable Class MomentumMovingAverageInput : Inherits LocalSignalInputBase : Implements Interfaces.IGenerateDataFormDisplayRules

    Sub New()

        MyBase.New()

        ' Momentum is measured on closing prices unless the caller changes this setting.
        Me.Compare_Type = HistoricalDataPoint.EnumPricePointType.Close

    End Sub

    ''' <summary>
    ''' For the Moving_Average_Type field, this returns a rule that shows or hides Period, depending
    ''' on whether DataHelper says the chosen average type needs a period.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules

        Dim R As New Rules.DataFormDisplayRule

        Select Case PropertyName

            Case NameOf(MomentumMovingAverageInput.Moving_Average_Type)


                R.AddToogleType(New List(Of String) From {NameOf(MomentumMovingAverageInput.Period)}, DataHelper.MovingAverageRequiresPeriod(Me.Moving_Average_Type))

        End Select

        Return R

    End Function

    ''' <summary>
    ''' Marked as a form display trigger, so the form rule built in GetDataFormDisplayRules follows
    ''' changes to this value.
    ''' </summary>
    <Attributes.FormDisplayTrigger()> Public Property Moving_Average_Type As DataHelper.MovingAverageList = DataHelper.MovingAverageList.Wma

    Private _Period As Integer = 10
    <Display(Description:="Number of candles to use when determining the Momentum Moving Average. Minimum value is 2.")> Public Property Period As Integer

        Get

            Return _Period

        End Get

        Set(value As Integer)

            ' Values below 2 are raised to 2.
            If value < 2 Then

                value = 2

            End If

            _Period = value

        End Set

    End Property

    <Display(Description:="Specifies the method used to calculate the Momentum Moving Average.")> Public Property Compare_Type As HistoricalDataPoint.EnumPricePointType

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' For symbol ABC with the defaults, this gives "ABC T(Close) M(Wma) P(10)".
            Return (MyBase.Symbol & String.Format(" T({0}) M({1}) P({2})", Compare_Type.ToString, Moving_Average_Type.ToString, Period)).Trim
        End Get
    End Property


    Public Overrides Function IsSafeRequest() As Boolean

        Return True

    End Function

End Class

<Serializable> Public NotInheritable Class MomentumMovingAverage : Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get

            Return New AddinClassInfo With {
                .Title = "[i] Momentum Moving Average", .Description = "Signals buy or sell based on moving average values of momentum. Above 0 signals buy and below 0 sell.",
                .UniqueGUID = "89c77e7e-c422-4ec5-b25a-8f1d50825b3c", .AddinType = AddinClassInfo.EnumAddinType.Signal_Strategy,
                .Released = #1/15/2013#,
                .QuickInfoURL = "http://docs.example/manual/signals/20_Momentum_Moving_Average.htm"
            }

        End Get
    End Property

    Public Function GetData(ByVal e As MomentumMovingAverageInput) As SignalOutput

        Dim Results As New SignalOutput

        If Not e.IsValid() Then

            Results.Errors.Clear()
            Results.Errors.Add(e.Errors)
            If Not Results.Errors.HasErrors Then Results.Errors.Add("Check input")

            Return Results

        End If

        Dim DataChain As HistoricalDataPointChain = MyBase.AddinConnection.Data.OHLC(e)
        Dim TempList As New HistoricalDataPointChain
        Dim Current As HistoricalDataPoint
        Dim Previous As HistoricalDataPoint

        If DataChain.Data.Count > 0 Then


            ' Momentum needs a previous candle, so N candles give N - 1 momentum bars. Requiring
            ' more candles than Period means, for example, that Period 10 needs at least 11
            ' candles and yields at least 10 bars.
            If DataChain.Data.Count > e.Period Then

                ' The first candle only serves as the reference for the second one, so the loop
                ' starts at 1.
                For I As Integer = 1 To DataChain.Data.Count - 1

                    Previous = DataChain.Data(I - 1)
                    Current = DataChain.Data(I)

                    ' Each momentum value becomes a bar of that value dated at its candle, as in
                    ' MACD, so the average below is taken over momentum and not over prices.
                    Dim Momentum = DataHelper.GetMomentumResult(Previous, e.Compare_Type, Current, e.Compare_Type).Momentum
                    TempList.Add(New HistoricalDataPoint(Momentum, Momentum, Momentum, Momentum, 0, Current.Date))

                Next

                If TempList.Data.Count > 0 Then

                    Dim MovingAverageLine As TechnicalOutput = DataHelper.GetMovingAverageLine(e, TempList, e.Moving_Average_Type)

                    ' An empty average line returns an error at once, and Process is not called.
                    If Not MovingAverageLine.Data.Any Then
                        Results.Errors.Add("No data")
                        Return Results
                    End If

                    ' Only the first series of the average output is used. Each averaged point is
                    ' matched to the price candle with the same date, and points with no matching
                    ' candle or a value of exactly zero produce no signal.
                    MovingAverageLine.Data(0).Data.ForEach(
                        Sub(o)

                            Current = DataChain.Data.Where(Function(k) k.Date = o.Date).FirstOrDefault

                            If Current IsNot Nothing AndAlso Not o.Value = 0 Then

                                ' A positive average means buy, priced at the candle's Low. A
                                ' negative average means sell, priced at the High. Signals keep
                                ' the order of the average line.
                                If o.Value > 0 Then

                                    Results.Data.Add(New SignalOutputItem(field:=Current.Low, [Date]:=o.Date, Signal:=SignalOutputItem.EnumSignalType.Buy))

                                Else

                                    Results.Data.Add(New SignalOutputItem(field:=Current.High, [Date]:=o.Date, Signal:=SignalOutputItem.EnumSignalType.Sell))

                                End If

                            End If

                        End Sub
                        )

                End If

            End If


            ' This also runs when there are too few candles for the period, in which case Results
            ' has no signals.
            Me.Process(Results, e)

        Else

            Results.Errors.Add("Data not ready!")

        End If


        Return Results

    End Function

End Class
