' Provides a stop trigger that places its stop at the last swing high or low found in history up
' to the entry order's execution time, with an optional one-time move of that stop to lock in
' profit. GetData keeps its state in e.Session under fixed keys (entry time, short flag, entry
' price, current stop, lock flag), so values worked out on one call are read back on later calls.
' The entry details come from the associated order only while the stored entry price is zero. The
' swing-point stop is computed once and then reused. Each call reports whether the current price
' has crossed that stop, in a direction that depends on whether the entry was a short sale.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.CommonClassCollections
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Helpers
Imports garleDor.Abstracts.CommonShared

#Region "Inputs"
''' <summary>
''' Special trigger designed to set a stop at the last swing point ( low or high ) before the order was placed.
''' </summary>
''' <remarks></remarks>
<Serializable, Attributes.ObsoleteAddin(Message:="No Alternative Exist")>
  Public NotInheritable Class LastSwingPointBeforeOrderInput
    Inherits TriggerInput
    Implements Interfaces.IGenerateDataFormDisplayRules

#Region "Inputs"

    ''' <summary>
    ''' Not a user setting; GetData overwrites it from Target before each swing-point search, so the
    ''' default only holds until then.
    ''' </summary>
    Friend Filter As SwingPoint.EnumSwingPointSearchFilter = SwingPoint.EnumSwingPointSearchFilter.All

    <Display(Description:="Specifies the target price point to act upon.")> _
    Public Property Target() As DataHelper.EnumHighLow = DataHelper.EnumHighLow.Low_Point

    Public Property Trigger_Price() As EnumQuotePriceType = EnumQuotePriceType.Last_Trade

    <Display(Description:="Specifies how the swing point is located. The 'Simple 3 Point Pattern' is the fastest and 'Complex Patterns' are more comprehensive (searching flat spots over multiple candles) but are far slower.")> _
    Public Property Search_Type() As SwingPoint.EnumSwingPointSearchType = SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern

    ''' <summary>
    ''' Acts as a display trigger: the form asks GetDataFormDisplayRules about this property to
    ''' decide which lock fields to show.
    ''' </summary>
    <Attributes.FormSeparatorAttribute("Lock"), Display(Description:="Optional : Enables feature that attempts to lock profit if price appreciates to a specified level."), Attributes.FormDisplayTrigger()> _
    Public Property Lock_Profit As Boolean

    <Display(Description:="Location above or below order executed price to apply lock.")> _
    Public Property Lock_Location As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Above

    <Display(Description:="Price type to follow to when locking profit.")> _
    Public Property Lock_Trigger_Price As EnumQuotePriceType = EnumQuotePriceType.Bid

    ''' <summary>
    ''' Both lock amounts are price distances added to or subtracted from the entry price, not
    ''' percentages.
    ''' </summary>
    <Display(Description:="Price target amount above or below order executed price that triggers lock.")> _
    Public Property Lock_After_Amount As Decimal = 0.13D

    <Display(Description:="Price amount to lock if 'Lock After Amount' conditions are met.")> _
    Public Property Lock_Amount As Decimal = 0.03D

#End Region

    ''' <summary>
    ''' Only "Lock_Profit" yields a rule; any other property name returns an empty rule that neither
    ''' shows nor hides anything.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim MyDataFormDutyCycleRule As New Rules.DataFormDisplayRule
        Dim MyIntervalFormItems As New List(Of String)

        Select Case PropertyName
            Case "Lock_Profit"
                MyIntervalFormItems.AddRange(New String() {"Lock_Location", "Lock_Trigger_Price", "Lock_After_Amount", "Lock_Amount"})
                ' The four lock settings are shown when Lock_Profit is on and hidden when it is
                ' off.
                If Me.Lock_Profit Then
                    MyDataFormDutyCycleRule.ShowProperties.AddRange(MyIntervalFormItems)
                Else
                    MyDataFormDutyCycleRule.HideProperties.AddRange(MyIntervalFormItems)
                End If
        End Select

        Return MyDataFormDutyCycleRule

    End Function
End Class
#End Region

''' <summary>
''' Special trigger designed to set a stop at the last swing point ( low or high ) before the order was placed.
''' </summary>
''' <remarks></remarks>
<Serializable, Attributes.ObsoleteAddin(Message:="No Alternative Exist")>
Public NotInheritable Class LastSwingPointBeforeOrder
  Inherits TriggerBase

#Region "Info"
  ''' <summary>
  ''' Unlike the quote signal, a new metadata object is built on every read.
  ''' </summary>
  Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
    Get
      Dim myClassInfo As New AddinClassInfo

      With myClassInfo
        .Title = "[i] Last Swing Point Before Order"
        .Description = "Special trigger designed to set a stop at the last swing point ( low or high ) before the order was placed."
        .UniqueGUID = "35F798AE-6BE5-46E4-BEE7-F45F21C9EAC1"
        .AddinType = AddinClassInfo.EnumAddinType.Stop_Trigger
        .Released = #10/3/2014#
        .QuickInfoURL = "http://www.tradedesk-help.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/Triggers/20_Last_Swing_Point_Before_Order.htm"
      End With

      Return myClassInfo
    End Get
  End Property
#End Region

  ''' <summary>
  ''' The trigger applies to every order leg except the entry leg.
  ''' </summary>
  Public Overrides Function Triggers(e As EnumOrderLegType) As Boolean
    Select Case e
      Case EnumOrderLegType.ENTRY
        Return False
      Case Else
        Return True
    End Select
  End Function

  Public Function GetData(e As LastSwingPointBeforeOrderInput) As TriggerOutput

    Dim myTriggerOutput As New TriggerOutput
    '------------------------------------------------------------------------------------------- 
    If Not e.IsValid Then
      ' Input errors replace existing ones, and a generic message is added if validation failed
      ' silently.
      myTriggerOutput.Errors.Clear()
      myTriggerOutput.Errors.Add(e.Errors)
      If Not myTriggerOutput.Errors.HasErrors Then myTriggerOutput.Errors.Add("Check input")
      Return myTriggerOutput
    End If
    '------------------------------------------------------------------------------------------- 

    Dim myOrderExecutedTime As Date = CDate(e.Session("EntryExecutedTime", Date.MinValue))
    Dim myOrderWasSoldSHort As Boolean = CBool(e.Session("ExecutedOrderWasSoldSHort", False))
    Dim myOrderExecutedPrice As Single = CSng(e.Session("EntryExecutedPrice", 0))

    ' A stored price of zero means the entry details are not known yet, so they are looked up from
    ' the associated order. If no order is found, the defaults are written back and the lookup is
    ' repeated on the next call.
    Select Case myOrderExecutedPrice
      Case 0
        Dim myFoundOrder As ActiveOrderBase = e.garleDor.Order.GetAssociatedOrder(e.AssociatedOrderInfo)
        If Not myFoundOrder Is Nothing Then
          myOrderExecutedTime = myFoundOrder.ResponseExecutedTime
          myOrderWasSoldSHort = myFoundOrder.ResponseWasSoldSHort
          myOrderExecutedPrice = Convert.ToSingle(myFoundOrder.ResponseExecutedPrice)
          myFoundOrder = Nothing
        End If

        With e.Session
          .Item("EntryExecutedTime") = myOrderExecutedTime
          .Item("ExecutedOrderWasSoldSHort") = myOrderWasSoldSHort
          .Item("EntryExecutedPrice") = myOrderExecutedPrice
        End With


    End Select

    ' The live quote supplies both the lock price and the stop-comparison price.
    Dim LastInputValue = e.garleDor.Data.Quote(e.Symbol)

    If LastInputValue.IsDataReady Then

      ' Without an execution time there is no cut-off for the history search, so the output stays
      ' at its defaults.
      If myOrderExecutedTime <> Date.MinValue Then

        'Something is wrong if the ResponseExecuteTime field isn't set correctly
        Dim LastStop As Decimal = CDec(e.Session.Item("LastStop", 0))
        ' A stored stop of zero means no swing point has been found yet; once a positive stop is
        ' stored, this search is skipped on later calls.
        If LastStop = 0 Then

          Dim myHistory = e.garleDor.Data.OHLC(e)

          ' Needs at least three bars before a search is tried.
          If myHistory.IsDataReady AndAlso myHistory.Data.Count > 2 Then

            ' Only bars dated at or before the entry's execution time are searched, so swing
            ' points that form after the order are ignored.
            Dim myHistoryBeforeOrder = (From aiData In myHistory.Data Where aiData.Date <= myOrderExecutedTime)

            Dim myHistoryBeforeOrderList As List(Of HistoricalDataPoint) = myHistoryBeforeOrder.ToList
            Select Case e.Target
              Case DataHelper.EnumHighLow.High_Point
                e.Filter = SwingPoint.EnumSwingPointSearchFilter.High_Point

              Case DataHelper.EnumHighLow.Low_Point
                e.Filter = SwingPoint.EnumSwingPointSearchFilter.Low_Point

            End Select
            ' The filter is derived from Target, so the search returns only highs or only lows.
            Dim MySwingPoints As List(Of SwingPoint) = DataHelper.GetPivots(myHistoryBeforeOrderList, e.Search_Type, e.Filter)
            If Not MySwingPoints Is Nothing AndAlso Not MySwingPoints.Count = 0 Then
              If e.Target = DataHelper.EnumHighLow.High_Point Then
                ' The most recent swing point in the list gives the stop: its High for a high
                ' target, otherwise its Low. An empty result leaves the stop at zero, and the
                ' search runs again next call.
                LastStop = CDec(MySwingPoints.Last.DataPoint.High)
              Else
                LastStop = CDec(MySwingPoints.Last.DataPoint.Low)
              End If
              e.Session.Item("LastStop") = LastStop
            End If

            'reset for the next run
            myHistoryBeforeOrderList = Nothing

            myOrderExecutedTime = Date.MinValue
            MySwingPoints = Nothing

          End If
        End If

        ' A stop of zero or below means no stop exists yet, so PriceConditionMet is left unset.
        If LastStop > 0 Then

          If e.Lock_Profit Then
            Dim LastStopWasLocked As Boolean = CBool(e.Session.Item("ProfitIsLocked", False))
            ' The lock is checked only until it succeeds once; after that the stored flag stops
            ' any further change to the stop.
            If LastStopWasLocked = False Then

              Dim myCurrentPrice As Decimal = DataHelper.GetPrice(LastInputValue, e.Lock_Trigger_Price)
              Select Case e.Lock_Location
                Case DataHelper.EnumLevelAboveBelowType.Above

                  ' Example: entry 10.00, Lock_After_Amount 0.13 and Lock_Amount 0.03 means a
                  ' price of 10.13 or higher moves the stop to 10.03.
                  LastStopWasLocked = Convert.ToSingle(myCurrentPrice) >= myOrderExecutedPrice + Convert.ToSingle(e.Lock_After_Amount)
                  If LastStopWasLocked Then
                    LastStop = CDec(myOrderExecutedPrice + Convert.ToSingle(e.Lock_Amount))
                  End If

                Case DataHelper.EnumLevelAboveBelowType.Below
                  ' Mirror of the Above case: entry 10.00 with the same amounts locks at a price
                  ' of 9.87 or lower and moves the stop to 9.97.
                  LastStopWasLocked = Convert.ToSingle(myCurrentPrice) <= myOrderExecutedPrice - Convert.ToSingle(e.Lock_After_Amount)
                  If LastStopWasLocked Then
                    LastStop = CDec(myOrderExecutedPrice - Convert.ToSingle(e.Lock_Amount))
                  End If
              End Select
              ' The flag is written even when false, but the stop is saved only when the lock
              ' fires, so the swing-point stop stays in place until then.
              e.Session.Item("ProfitIsLocked") = LastStopWasLocked
              If LastStopWasLocked Then e.Session.Item("LastStop") = LastStop

            End If
          End If

          ' A short entry's stop is hit when the price rises to or above it; a long entry's stop
          ' is hit when the price falls to or below it.
          If myOrderWasSoldSHort Then
                myTriggerOutput.PriceConditionMet = DataHelper.GetPrice(LastInputValue, e.Trigger_Price) >= LastStop
            Else
                myTriggerOutput.PriceConditionMet = DataHelper.GetPrice(LastInputValue, e.Trigger_Price) <= LastStop
            End If

        End If
      End If

    Else
      myTriggerOutput.Errors.Add("Data not ready!")
    End If
    Return myTriggerOutput
  End Function
End Class
