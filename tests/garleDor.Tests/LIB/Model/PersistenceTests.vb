Imports garleDor.Abstracts
Imports garleDor.Data
Imports Xunit

Namespace Model

    Public Class PersistenceTests

        <Fact>
        Public Sub AQuoteSavedToXmlLoadsBackIntoANewObject()
            Dim q As New Quote("AAPL") With {.lastTrade = 101.25D, .bid = 101.2D, .ask = 101.3D, .type = Quote.EnumType.Option, .strikePrice = 100D}
            q.SetExpiration(New Date(2015, 1, 17))

            Dim copy As New Quote
            ' Loading the saved XML text into a new Quote restores its fields and option
            ' expiration. It also restores the same ItemGUID, so the copy keeps the original's
            ' identity.
            copy.LoadFromXMLPart(q.Save.ToString)

            Assert.Equal("AAPL", copy.symbol)
            Assert.Equal(101.25D, copy.lastTrade)
            Assert.Equal(Quote.EnumType.Option, copy.type)
            Assert.Equal(New Date(2015, 1, 17), copy.GetExpiration)
            Assert.Equal(q.ItemGUID, copy.ItemGUID)
        End Sub

        <Fact>
        Public Sub EnumsAreSavedAsNumbersAndAliasesReadBackAsTheSameValue()
            Dim o As New Order With {.orderAction = OrderBase.enumOrderAction.SSHR}
            Dim x = o.Save
            ' SSHR saves as SellShort's number, so the two names share one value.
            Assert.Equal(CInt(OrderBase.enumOrderAction.SellShort).ToString, x.Attribute("orderAction").Value)

            ' The name BuyToClose, given as text, reads back as SBUY.
            x.Attribute("orderAction").Value = "BuyToClose"
            Dim r As New Order
            r.Load(x)
            Assert.Equal(OrderBase.enumOrderAction.SBUY, r.orderAction)

            Dim c As New HistQuoteDataBaseRequest
            ' The numeric text 1440 loads as Bar1D, and the name Current_Day_1 loads as Today.
            c.LoadFromXMLPart("<r Interval=""1440"" Time_Span=""Current_Day_1"" />")
            Assert.Equal(HistQuoteDataBaseRequest.EnumBarInterval.Bar1D, c.Interval)
            Assert.Equal(HistQuoteDataBaseRequest.EnumBarTimeSpan.Today, c.Time_Span)
        End Sub

        ''' <summary>
        ''' A minimal SuperBaseAbstract subclass with a nullable Double, used to test loading a
        ''' Nullable property.
        ''' </summary>
        Private Class WithNullable
            Inherits SuperBaseAbstract
            Public Property Limit As Double?
        End Class

        <Fact>
        Public Sub AStructWithoutIConvertibleIsSavedAsText()
            Dim r As New Arguments.Level1StreamingSnapShotRequest With {.PurgeTimeOut = TimeSpan.FromSeconds(90)}
            ' The TimeSpan is written as its text "00:01:30", and Copy reads it back as 90
            ' seconds.
            Assert.Equal("00:01:30", r.Save.Attribute("PurgeTimeOut")?.Value)
            Assert.Equal(TimeSpan.FromSeconds(90), DirectCast(r.Copy, Arguments.Level1StreamingSnapShotRequest).PurgeTimeOut)
        End Sub

        <Fact>
        Public Sub ANullableLoadsFromItsText()
            Dim n As New WithNullable
            n.LoadFromXMLPart("<r Limit=""4"" />")
            ' The text "4" becomes the Double held inside the nullable.
            Assert.Equal(4.0, n.Limit.Value)
        End Sub

        <Fact>
        Public Sub SaveToByKeyIsReadBackByGetLoadByKey()
            Dim root = SuperSubBaseAbstract.CreateNewByName("Layout")
            ' Loading by the same key returns the saved quote, and an unknown key returns Nothing.
            SuperSubBaseAbstract.SaveToByKey(root, "Quote", New Quote("MSFT").Save)
            Dim q As New Quote
            q.Load(SuperSubBaseAbstract.GetLoadByKey(root, "Quote"))
            Assert.Equal("MSFT", q.symbol)
            Assert.Null(SuperSubBaseAbstract.GetLoadByKey(root, "Missing"))
        End Sub

        <Fact>
        Public Sub AConditionTreeReloadsWithItsChildrenValuesAndFormula()
            Dim root As New MarketCondition With {.Title = "Root", .ConditionType = MarketCondition.EnumConditionTypes.PropertyExtension}
            root.Add(New MarketCondition With {.Title = "Price", .ConditionType = MarketCondition.EnumConditionTypes.QuoteAbove, .Value1 = "12.5"})
            root.Items(0).Formula.Formula = "a + b"
            ' Rebuilding from the saved XML restores each child's Value1 and formula. Each child
            ' also gets its parent's condition type, and its Parent points at the new root.
            Dim back As New MarketCondition(root.Save)
            Dim child = back.FindModuleByName("Price")
            Assert.Equal("12.5", child.Value1)
            Assert.Equal("a + b", child.Formula.Formula)
            Assert.Equal(MarketCondition.EnumConditionTypes.PropertyExtension, child.ParentConditionType)
            Assert.Same(back, child.Parent)
        End Sub

        <Fact>
        Public Sub AnOptimizationSettingCopiesItsValuesAndStepsThroughThem()
            Dim o As New OptimizationSetting With {.PropertyName = "Period", .Enabled = True}
            o.SelectedValues.AddRange({5D, 10.5D})
            ' The copy keeps the selected values in order and starts at the first one, 5.
            Dim c = DirectCast(o.Copy, OptimizationSetting)
            Assert.Equal({5D, 10.5D}, c.SelectedValues.ToArray)
            Assert.Equal(5D, c.GetCurrentValue.Value)
            ' Each increment moves to the next value, so after two increments over two values the
            ' setting is complete and has no valid current value.
            c.IncrementFactorial()
            Assert.False(c.IsComplete)
            c.IncrementFactorial()
            Assert.True(c.IsComplete)
            Assert.False(c.GetCurrentValue.IsValid)
        End Sub

        <Fact>
        Public Sub ErrorsCollectTextExceptionsAndOtherListsAndCategoriseOnlyUncategorised()
            Dim e As New Errors
            Assert.False(e.HasErrors)
            ' Errors takes plain text, an exception's message and the entries of another Errors
            ' list.
            e.Add("first")
            e.Add(New InvalidOperationException("second"))
            Dim other As New Errors("third")
            other.ApplyCategory("Other")
            e.Add(other)
            ' ApplyCategory fills in only entries with no category, so "third" keeps Other.
            e.ApplyCategory("Mine")

            Assert.Equal({"first", "second", "third"}, e.Select(Function(i) i.Problem).ToArray)
            Assert.Equal({"Mine", "Mine", "Other"}, e.Select(Function(i) i.Category).ToArray)
            ' A response built from an exception reports errors.
            Assert.True(New Response.BasicResponse(New Exception("x")).HasErrors)
        End Sub

    End Class

End Namespace
