' Pairs an entry order with its first later matching exit from a list and records the price range
' the trade spanned. High and Low start from the two execution prices. They are then replaced by
' the extremes of historical bars inside the trade window, if any exist. The shared helpers let
' callers check beforehand whether a matching exit exists.
Imports garleDor.Abstracts
Imports garleDor.Data

Public NotInheritable Class ProfitStudyItem

    Public Sub New(Entry As OrderList, d As IEnumerable(Of OrderList), h As IEnumerable(Of HistoricalDataPoint))
        EntryOrder = Entry
        ' The first match in list order wins, so the ordering of d decides which exit is used.
        ExitOrder = d.FirstOrDefault(Function(s) s IsNot Nothing AndAlso IsPotentialMathcingSell(Entry, s))
        If (ExitOrder Is Nothing) Then
            ' Without a match, the exit is a copy of the entry, so the window covers a single
            ' instant.
            ExitOrder = EntryOrder.Copy
        End If

        ' Widening each end by one millisecond lets the strict comparisons below include bars
        ' stamped exactly at the entry or exit time.
        Dim eTime = ExitOrder.orderExecutedTime.AddMilliseconds(1)
        Dim sTime = Entry.orderExecutedTime.AddMilliseconds(-1)

        High = Math.Max(ExitOrder.executedPrice, Entry.executedPrice)
        Low = Math.Min(ExitOrder.executedPrice, Entry.executedPrice)

        ' Bar extremes overwrite the execution-price range rather than widening it.
        Dim lh = h.Where(Function(o) o.Date > (sTime) AndAlso o.Date < (eTime)).ToList
        If (lh IsNot Nothing AndAlso lh.Count > 0) Then
            High = CDec(lh.Max(Function(o) o.High))
            Low = CDec(lh.Min(Function(o) o.Low))
        End If
    End Sub

    Public Property EntryOrder As OrderList
    Public Property ExitOrder As OrderList
    Public Property Width As Decimal
    Public Property Bottom As Decimal
    Public Property Top As Decimal
    Public Property High As Decimal
    Public Property Low As Decimal
    Public Property Left As Decimal
    Public Property Right As Decimal

    Public Property HighestPriceLevel As Decimal
    Public Property ExitPriceLevel As Decimal
    Public Property EntryPriceLevel As Decimal

    Public Shared Function CanDisplayProfitStudy(e As OrderList, d As IEnumerable(Of OrderList)) As Boolean
        Try
            ' Any exception raised while matching gives False instead of propagating.
            Return d.FirstOrDefault(Function(s) s IsNot Nothing AndAlso IsPotentialMathcingSell(e, s)) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function IsPotentialMathcingSell(e As OrderList, s As OrderList) As Boolean
        ' A match needs the same batch ID, a strictly later execution time, and an order able to
        ' reverse the entry regardless of quantity.
        Return CommonShared.StringEquals(e.BatchID, s.BatchID) AndAlso s.orderExecutedTime > e.orderExecutedTime _
            AndAlso CType(e, OrderBase).CanReverseTransactionIgnoreQuantity(CType(s, OrderBase))
    End Function

End Class
