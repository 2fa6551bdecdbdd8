' Produces a quote-based signal in one of two modes. Time_Based_Vector checks at most once per
' Minimum_Value in Units: it compares the price change since the last check against an operator
' range and emits the configured signal on a match. Price_Beta keeps a reference price and
' switches between BUY and SELL when the move from that reference reaches a threshold derived from
' Minimum_Value in Beta_Units. Otherwise it keeps the previous signal. Both modes keep their
' previous price, interval time or signal in the input's Session between calls. The input's
' display rules show only the properties the chosen mode uses.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Abstracts.CommonShared

'********************************************************************************************************************
' This is the example I use in all of my demo's.
' If you right click on the Addin in the Filters area and chose execute it will run in a message box.
'   Otherwise you can drag it to the strategy area and drag any filter on it you wish.
'********************************************************************************************************************
<Serializable()>
Public NotInheritable Class Quote_VectorInput
    Inherits QuoteSignalInput
    Implements IGenerateDataFormDisplayRules

    Public Enum EnumSolution
        Time_Based_Vector = 0
        Price_Beta = 1
    End Enum
    ''' <summary>
    ''' Solution picks the branch run in Quote_VectorAddin.GetData and drives the toggles in
    ''' GetDataFormDisplayRules.
    ''' </summary>
    <FormDisplayTrigger()>
    Public Property Solution As EnumSolution


    ''' <summary>
    ''' Signals is emitted only by Time_Based_Vector. Price_Beta decides between BUY and SELL
    ''' itself.
    ''' </summary>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.BUY

    <Display(Description:="Inverts Buy / Sell signals.")>
    Public Property Invert_Signal As Boolean

    Public Overrides Property Symbol As String


    <FormDisplayTrigger()>
    <Display(Description:="Specifies the source of the price.")>
    Public Property Price_Source As EnumQuotePriceType

    ''' <summary>
    ''' Minimum_Value is the interval length in Units for Time_Based_Vector. For Price_Beta it is
    ''' the basis for the move threshold in Beta_Units.
    ''' </summary>
    <FormSeparatorAttribute("Details")>
    Public Property Minimum_Value As Decimal

    Public Property Units As EnumTimeUnits
    Public Property Beta_Units As Enums.EnumAmountUnit


    <FormDisplayTrigger()>
    Public Property [Operator] As EnumOperatorTypes
    ''' <summary>
    ''' Value_1 and Value_2 bound the time-based comparison only. Value_2 matters only for operators
    ''' that need a second bound.
    ''' </summary>
    Public Property Value_1 As Double
    Public Property Value_2 As Double

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim gdf As New Rules.DataFormDisplayRule
        ' Each toggle pairs a property with the condition under which it applies. Operator and
        ' Value_1 apply outside Price_Beta. Value_2 additionally needs an operator that takes a
        ' second value.
        gdf.AddToogleType("Operator", Solution <> EnumSolution.Price_Beta)
        gdf.AddToogleType("Value_1", Solution <> EnumSolution.Price_Beta)
        gdf.AddToogleType("Value_2", Solution <> EnumSolution.Price_Beta AndAlso RequiresSecondValue([Operator]))


        Dim hideprop As New List(Of String)
        Dim showprop As New List(Of String)
        ' When the property being edited is Operator, or Solution in time mode, Value_2 is also
        ' listed explicitly as shown or hidden. The Price_Beta case adds nothing here because the
        ' toggles above already cover it.
        Select Case PropertyName
            Case "Operator"
                showprop.Add("Value_2")
                If RequiresSecondValue([Operator]) = True Then
                    gdf.ShowProperties.AddRange(showprop)
                Else
                    gdf.HideProperties.AddRange(showprop)
                End If

            Case "Solution"
                Select Case Solution
                    Case EnumSolution.Time_Based_Vector
                        showprop.Add("Value_2")
                        If RequiresSecondValue([Operator]) = True Then
                            gdf.ShowProperties.AddRange(showprop)
                        Else
                            gdf.HideProperties.AddRange(showprop)
                        End If
                    Case EnumSolution.Price_Beta
                End Select

        End Select




        ' Invert_Signal and Beta_Units apply only to Price_Beta, and Units and Signals apply only
        ' to Time_Based_Vector.
        gdf.AddToogleType("Invert_Signal", Solution = EnumSolution.Price_Beta)
        gdf.AddToogleType("Beta_Units", Solution = EnumSolution.Price_Beta)


        gdf.AddToogleType("Units", Solution = EnumSolution.Time_Based_Vector)
        gdf.AddToogleType("Signals", Solution = EnumSolution.Time_Based_Vector)


        Return gdf
    End Function

    ''' <summary>
    ''' Both arguments are tick counts. Their difference is converted to minutes and compared with
    ''' Minimum_Value converted by ToMinutes. If that gives 5 minutes, 3 elapsed minutes return
    ''' False and 5 return True. With lastPrintedTime at 0, the elapsed span is the whole current
    ''' time, so the first call passes.
    ''' </summary>
    Friend Function MeetsIntervalRequirement(lastPrintedTime As Long, CurrentTime As Long) As Boolean

        Return New TimeSpan(CurrentTime - lastPrintedTime).TotalMinutes >= ToMinutes(Units, Minimum_Value)
    End Function

End Class


'********************************************************************************************************************
'********************************************************************************************************************
'********************************************************************************************************************
'********************************************************************************************************************
<Serializable()>
Public NotInheritable Class Quote_VectorAddin
    Inherits QuoteSignalBase

    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Price & Vector"
                    .Description = "Observes vectors ( direction ) over specified time or beta."
                    .UniqueGUID = "DEBF9622-83B9-4C09-A6BF-E162E4BD4471"
                    .AddinType = AddinClassInfo.EnumAddinType.COMPONENT
                    .Released = New Date(2017, 1, 7)
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    Public Function GetData(ByVal e As Quote_VectorInput) As Addin.QuoteSignalOutput
        Dim res As New Addin.QuoteSignalOutput
        If Not e.IsValid() Then
            res.Errors.Clear()
            res.Errors.Add(e.Errors)
            If Not res.Errors.HasErrors Then
                res.Errors.Add("Check input")
            End If
            Return res
        End If

        ' One quote is fetched per call and used by whichever mode runs.
        Dim q As Abstracts.Quote = e.garleDor.Data.Quote(e.Symbol)


        Dim PreviousPrice As Decimal
        Dim IntervalTime As Long
        Select Case e.Solution
            Case Quote_VectorInput.EnumSolution.Time_Based_Vector
                ' This reads the time of the last evaluation, falling back to 0 before the first
                ' one.
                IntervalTime = e.Session("IntervalTime", 0)
                If q.IsDataReady = True Then
                    ' When the interval has not elapsed, the same "Data not ready!" message is
                    ' reported, and IntervalTime is written back unchanged.
                    If e.MeetsIntervalRequirement(IntervalTime, e.garleDor.DataSourceContext.CurrentTime.Ticks) = True Then
                        ' Until a price has been stored, the quote's open stands in as the
                        ' previous price. The first check therefore measures the move since the
                        ' open.
                        PreviousPrice = e.Session("PreviousPrice", q.open)
                        Dim CurrentPrice As Decimal = q.GetPriceFromPriceType(e.Price_Source)
                        IntervalTime = e.Session("IntervalTime", e.garleDor.DataSourceContext.CurrentTime.Ticks)
                        If PreviousPrice > Decimal.Zero Then
                            ' For example, a previous price of 100 and a current price of 101.5
                            ' give 1.5, which is tested with Operator against Value_1 and Value_2.
                            If CompareValues(CDbl(CurrentPrice - PreviousPrice), e.Operator, e.Value_1, e.Value_2) = True Then
                                res.Data.SignalType = e.Signals
                            Else
                                res.Errors.Add("Price movement criteria was not met!!")
                            End If
                        Else
                            res.Errors.Add("Initial price was not met!!")
                        End If
                        ' Price and interval time advance whether or not the criteria matched, so
                        ' each check measures only the move since the last check.
                        PreviousPrice = CurrentPrice
                        e.Session("PreviousPrice") = PreviousPrice
                        IntervalTime = e.garleDor.DataSourceContext.CurrentTime.Ticks
                    Else
                        res.Errors.Add("Data not ready!")
                    End If
                Else
                    res.Errors.Add("Data not ready!")
                End If
                ' The interval time is written back on all three paths through this branch.
                e.Session("IntervalTime") = IntervalTime


            Case Quote_VectorInput.EnumSolution.Price_Beta
                If q.IsDataReady = True Then
                    Dim CurrentPrice As Decimal = q.GetPriceFromPriceType(e.Price_Source)
                    PreviousPrice = e.Session("PreviousPrice", 0)
                    ' A stored 0, or nothing stored, makes the current price the reference. The
                    ' first call then sees no change and keeps the stored signal, which starts as
                    ' NEUTRAL.
                    If PreviousPrice = Decimal.Zero Then PreviousPrice = CurrentPrice

                    Dim CurrentSignal As Addin.SignalOutputItem.EnumSignalType = e.Session("Signal", Addin.SignalOutputItem.EnumSignalType.NEUTRAL)
                    Dim PriceBeta As Decimal = Abstracts.MarketMath.GetOffsetPrice(PreviousPrice, e.Minimum_Value, e.Beta_Units, q)
                    Dim tickschange As Decimal

                    ' The change is expressed in the same unit as the threshold: raw price,
                    ' percentage change or ticks. For example, a reference of 100.00, a current
                    ' price of 100.25 and a MinTick of 0.05 give 5 ticks. The threshold is divided
                    ' by MinTick in the same way.
                    Select Case e.Beta_Units
                        Case Enums.EnumAmountUnit.Price
                            tickschange = CurrentPrice - PreviousPrice

                        Case Enums.EnumAmountUnit.Percentage
                            tickschange = DataHelper.PercentageChangeSimple(PreviousPrice, CurrentPrice)

                        Case Enums.EnumAmountUnit.Tick

                            tickschange = (CurrentPrice - PreviousPrice) / q.MinTick

                            PriceBeta = PriceBeta / q.MinTick

                    End Select

                    ' By default the output repeats the last signal.
                    res.Data.SignalType = CurrentSignal

                    ' A signal fires only for a nonzero move at least as large as the threshold. A
                    ' rise gives BUY and a fall gives SELL, and Invert_Signal reverses this.
                    If (Math.Abs(tickschange) >= Math.Abs(PriceBeta)) And Math.Abs(tickschange) > Decimal.Zero Then
                        If ((e.Invert_Signal = False) AndAlso (tickschange > Decimal.Zero)) OrElse
                        ((e.Invert_Signal = True) AndAlso (tickschange < Decimal.Zero)) Then
                            res.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.BUY
                        Else
                            res.Data.SignalType = Addin.SignalOutputItem.EnumSignalType.SELL
                        End If

                        ' The reference moves only when a signal fires, so smaller moves add up
                        ' against the old reference until the threshold is reached.
                        PreviousPrice = CurrentPrice
                    End If

                    ' The signal is stored as an integer and read back as the starting signal on
                    ' the next call.
                    e.Session("Signal") = CInt(res.Data.SignalType)
                    e.Session("PreviousPrice") = PreviousPrice
                Else
                    res.Errors.Add("Data not ready!")
                End If
        End Select

        Return res
    End Function


End Class
