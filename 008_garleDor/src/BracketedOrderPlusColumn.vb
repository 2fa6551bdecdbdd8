Imports garleDor.Abstracts

''' <summary>
''' A column of BracketOrderPlusTower: holds one BracketOrderPricePoint per priced leg of the
''' tower's PriceTowerPricePoints, each at the height of its price on the tower's price ladder.
''' </summary>
Public NotInheritable Class BracketedOrderPlusColumn
    Inherits UserControl
    Implements IDisposable

    Private ReadOnly Legs As New Canvas
    Private ReadOnly _Points As New List(Of BracketOrderPricePoint)

    Public Sub New()
        Content = Legs
        ClipToBounds = False
    End Sub

    Public Property ParentControl As BracketOrderPlusTower

    ''' <summary>How the legs show their price (set by PriceTowerControl).</summary>
    Friend Property PriceDisplayMode As PriceTowerControl.EnumPriceDisplayMode
    ''' <summary>The tower's base price, that RobotOrderModel mode shows the legs' distance from.</summary>
    Friend Property BasePrice As Decimal

    Friend ReadOnly Property Points As IEnumerable(Of BracketOrderPricePoint)
        Get
            Return _Points
        End Get
    End Property

    Public Function GetPoint(ItemGUID$) As BracketOrderPricePoint
        Return _Points.FirstOrDefault(Function(b) b.Point.ItemGUID = ItemGUID)
    End Function

#Region "Legs"

    ''' <summary>
    ''' Adds the visual of leg p (under the leg Parent, or Nothing for a leg of the tower) and
    ''' registers it with the tower.
    ''' </summary>
    Friend Function AddPoint(ByVal p As PriceTowerPricePoint, ByVal Parent As BracketOrderPricePoint) As BracketOrderPricePoint
        Dim b As New BracketOrderPricePoint(p, Me, If(Parent Is Nothing, 0, Parent.Depth + 1))
        _Points.Add(b)
        Legs.Children.Add(b)
        ParentControl.RegisterPoint(b, If(Parent Is Nothing, Nothing, Parent.Point))
        PositionPoint(b)
        Return b
    End Function

    ''' <summary>
    ''' Makes the visuals match the priced legs of e: adds the missing ones, drops those whose leg
    ''' is gone or has no price.
    ''' </summary>
    Public Sub SyncOrderInformation(ByVal e As PriceTowerPricePoints)
        Dim Priced As New List(Of PriceTowerPricePoint)
        For Each p In e.Items
            SyncPoint(p, Nothing, Priced)
        Next
        _Points.Where(Function(b) Not Priced.Contains(b.Point)).ToList.ForEach(AddressOf DropVisual)
        UpdateBasedOnGridChange()
    End Sub

    Private Sub SyncPoint(ByVal p As PriceTowerPricePoint, ByVal Parent As BracketOrderPricePoint, ByVal Priced As List(Of PriceTowerPricePoint))
        If p Is Nothing OrElse p.Price <= 0 OrElse p.MarkedForRemoval Then Exit Sub
        Priced.Add(p)
        Dim b = _Points.FirstOrDefault(Function(v) v.Point Is p)
        If b Is Nothing Then b = AddPoint(p, Parent)
        For Each c In p.Orders
            SyncPoint(c, b, Priced)
        Next
    End Sub

    Private Sub DropVisual(ByVal b As BracketOrderPricePoint)
        _Points.Remove(b)
        Legs.Children.Remove(b)
        b.ParentControl = Nothing
    End Sub

    ''' <summary>Removes the leg and the legs under it, each unregistered with the tower first.</summary>
    Public Sub RemovePoint(ItemGUID$)
        Dim b = GetPoint(ItemGUID)
        If b Is Nothing Then Exit Sub
        Dim Removed = _Points.Where(Function(v) b.Point.Contains(v.Point)).ToList
        For Each v In Removed
            ParentControl.UnRegisterPoint(v)
            DropVisual(v)
        Next
        ParentControl.NotifyRemovePoint(ItemGUID)
        ParentControl.NotifyPointRemoved()
    End Sub

    Public Sub RemoveAllOrderlegs()
        For Each v In _Points.ToList
            ParentControl.UnRegisterPoint(v)
            DropVisual(v)
        Next
        ParentControl.NotifyPointRemoved()
    End Sub

    ''' <summary>Drops the visuals only; the legs and the tower's listeners are left alone.</summary>
    Public Sub ClearPricePoints()
        _Points.ToList.ForEach(AddressOf DropVisual)
    End Sub

    Friend Sub UnSelectAll()
        _Points.ForEach(Sub(b) b.Selected = False)
    End Sub

#End Region

#Region "Positions"

    ''' <summary>Places the legs on the ladder again and refreshes what they show.</summary>
    Public Sub UpdateBasedOnGridChange()
        For Each b In _Points
            b.UpdatePriceTitle()
            PositionPoint(b)
        Next
    End Sub

    Public Sub UpdateBasedOnGridChange_LegPositionOnly()
        _Points.ForEach(AddressOf PositionPoint)
    End Sub

    ''' <summary>Not while the column is out of a window (nothing to measure against): the leg keeps its place.</summary>
    Private Sub PositionPoint(ByVal b As BracketOrderPricePoint)
        If Window.GetWindow(Me) Is Nothing Then Exit Sub
        Try
            b.Y = ParentControl.GetYBasedOnPrice2(b, b.Price)
        Catch
        End Try
    End Sub

    ''' <summary>The first target leg shows the profit, the first stop leg the loss.</summary>
    Public Sub UpdatePL(ByVal PL As BracketOrderPlusPL)
        Dim Target = _Points.FirstOrDefault(Function(b) b.Depth = 0 AndAlso b.Point.PriceGroup = OrderBase.EnumOrderPointType.Target)
        Dim StopLoss = _Points.FirstOrDefault(Function(b) b.Depth = 0 AndAlso b.Point.PriceGroup = OrderBase.EnumOrderPointType.Stop)
        For Each b In _Points
            If b Is Target Then
                b.SetPL(PL.ProfitContent)
            ElseIf b Is StopLoss Then
                b.SetPL(PL.LossContent)
            Else
                b.SetPL(Nothing)
            End If
        Next
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        ClearPricePoints()
        ParentControl = Nothing
    End Sub

End Class
