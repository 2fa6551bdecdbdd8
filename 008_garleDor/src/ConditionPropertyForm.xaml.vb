Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core

''' <summary>
''' The property pane of ConditionForm_Advanced: it edits the selected condition (its own settings,
''' and the input of its add-in), adds a condition for a chosen strategy add-in, links a strategy
''' link to its file, names the quote of a price condition and edits a formula's text and variables.
''' </summary>
Partial Public NotInheritable Class ConditionPropertyForm
    Inherits UserControl
    Implements IDisposable

    Public Event OnAddMarketCondition(ByVal c As MarketCondition)
    Public Event OnConditionChanged(ByVal c As MarketCondition)
    Public Event OnLinkStrategy(ByVal Link As MarketCondition, ByVal Strategy As MarketCondition, ByVal e As IOImportExportArgument)

    Private _Condition As MarketCondition

    Public Sub New()
        InitializeComponent()
        Me.DataFormCondition.LoadAnyPublicProperty = True
    End Sub

    Private ReadOnly Property Master As MasterApplication
        Get
            Return MasterHolder.GetMaster
        End Get
    End Property

    ''' <summary>With it, each property of an add-in input that can be optimized gets an optimization button (back-tests).</summary>
    Public Property AppendOptimizationControls As Boolean
        Get
            Return Me.DataFormInput.AppendCustomColumnsPerMember
        End Get
        Set(value As Boolean)
            Me.DataFormInput.AppendCustomColumnsPerMember = value
        End Set
    End Property

    ''' <summary>Whether the conditions can take their quote from an order; without it a price condition names its own symbol.</summary>
    Public Property SupportsConditionFromOrderQuote As Boolean = True

    ''' <summary>Shows c for editing.</summary>
    Public Sub StartNew(ByVal c As MarketCondition)
        Me._Condition = c
        If Me.ComboAddins.ItemsSource Is Nothing Then
            With Master.Applications.Strategy
                Me.ComboAddins.ItemsSource = .StrategyDataMiner.Concat(.StrategyTechnicals).Concat(.StrategySignals).Concat(.StrategyQuoteSignals).Concat(.StrategyUtilites).Concat(.StrategyPropertyExtension).OrderBy(Function(a) a.Title).ToList
            End With
        End If
        Me.DataFormCondition.DataFormItem = c
        Me.DataFormInput.DataFormItem = If(c Is Nothing, Nothing, c.Input)
        ShowPanels()
    End Sub

    ''' <summary>
    ''' The link panel shows for a strategy link, the formula panel for a formula, the input form
    ''' for an add-in input (the condition's or a formula variable's), and the symbol for QuoteAbove (it compares the condition's own quote) or, where no
    ''' order quote is at hand, for QuoteBelow.
    ''' </summary>
    Private Sub ShowPanels()
        Dim c = Me._Condition
        If c Is Nothing Then Exit Sub
        Me.PanelStrategyLink.Visibility = UIHelper.ToVisibilityCollasped(c.ConditionType = MarketCondition.EnumConditionTypes.StrategyLink)
        Me.TextLinkLocation.Text = c.StrategyLinkLocation
        Me.PanelFormula.Visibility = UIHelper.ToVisibilityCollasped(c.ConditionType = MarketCondition.EnumConditionTypes.FormulaConditionType)
        Me.TextFormula.Text = c.Formula.Formula
        Me.ListVariables.ItemsSource = c.Formula.Items
        Me.DataFormInput.Visibility = UIHelper.ToVisibilityCollasped(Me.DataFormInput.DataFormItem IsNot Nothing)
        Me.PanelSymbol.Visibility = UIHelper.ToVisibilityCollasped(c.ConditionType = MarketCondition.EnumConditionTypes.QuoteAbove OrElse (c.ConditionType = MarketCondition.EnumConditionTypes.QuoteBelow AndAlso Not SupportsConditionFromOrderQuote))
        Me.TextSymbol.Text = If(c.Quote Is Nothing, Nothing, c.Quote.symbol)
    End Sub

    Private Sub NotifyConditionChanged()
        ShowPanels()
        Me._Condition.NotifyChange()
        RaiseEvent OnConditionChanged(Me._Condition)
    End Sub

    Private Sub DataForm_DataChanged(sender As Object) Handles DataFormCondition.DataChanged, DataFormInput.DataChanged
        If Me._Condition IsNot Nothing Then NotifyConditionChanged()
    End Sub

    Private Sub TextSymbol_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextSymbol.LostFocus
        If Me._Condition Is Nothing Then Exit Sub
        Me._Condition.Quote = If(String.IsNullOrWhiteSpace(Me.TextSymbol.Text), Nothing, New Quote(Me.TextSymbol.Text.Trim.ToUpperInvariant))
        NotifyConditionChanged()
    End Sub

    Private Sub TextFormula_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextFormula.LostFocus
        If Me._Condition Is Nothing Then Exit Sub
        Me._Condition.Formula.Formula = Me.TextFormula.Text
        NotifyConditionChanged()
    End Sub

    ''' <summary>A formula variable: the chosen technical, whose latest value the formula reads under the name typed.</summary>
    Private Sub btnAddVariable_Click(sender As Object, e As RoutedEventArgs) Handles btnAddVariable.Click
        Dim a = TryCast(Me.ComboAddins.SelectedItem, AddinClassInfo)
        If Me._Condition Is Nothing OrElse a Is Nothing OrElse String.IsNullOrWhiteSpace(Me.TextVariable.Text) Then Exit Sub
        Dim i = TryCast(Master.Applications.Strategy.GetAddinInputObject(a), InputIndicatorBase)
        If i Is Nothing Then Exit Sub
        i._Formula_Variable = Me.TextVariable.Text.Trim
        Me._Condition.Formula.Items.Add(New MarketCondition With {.Title = i._Formula_Variable & " = " & a.Title, .Addin = CType(a.Copy, AddinClassInfo), .Input = i})
        NotifyConditionChanged()
    End Sub

    Private Sub btnRemoveVariable_Click(sender As Object, e As RoutedEventArgs) Handles btnRemoveVariable.Click
        Dim v = TryCast(Me.ListVariables.SelectedItem, MarketCondition)
        If Me._Condition Is Nothing OrElse v Is Nothing Then Exit Sub
        Me._Condition.Formula.Items.Remove(v)
        Me.DataFormInput.DataFormItem = Me._Condition.Input
        NotifyConditionChanged()
    End Sub

    ''' <summary>The input form edits the selected variable's add-in input.</summary>
    Private Sub ListVariables_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListVariables.SelectionChanged
        Dim v = TryCast(Me.ListVariables.SelectedItem, MarketCondition)
        If v Is Nothing Then Exit Sub
        Me.DataFormInput.DataFormItem = v.Input
        ShowPanels()
    End Sub

    ''' <summary>A new condition that runs the chosen add-in with a fresh input.</summary>
    Private Sub btnAddAddin_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAddin.Click
        Dim a = TryCast(Me.ComboAddins.SelectedItem, AddinClassInfo)
        If a Is Nothing Then Exit Sub
        Dim c As New MarketCondition With {.Title = a.Title, .Addin = CType(a.Copy, AddinClassInfo),
                                           .ConditionType = MarketCondition.GetConditionType(a.AddinType)}
        c.Input = TryCast(Master.Applications.Strategy.GetAddinInputObject(a), InputBase)
        RaiseEvent OnAddMarketCondition(c)
    End Sub

    ''' <summary>Reads a saved strategy from a file chosen by the user and hands it to the link being edited.</summary>
    Private Sub btnLinkStrategy_Click(sender As Object, e As RoutedEventArgs) Handles btnLinkStrategy.Click
        If Me._Condition Is Nothing Then Exit Sub
        Dim s As New MarketCondition
        Dim r = Master.Applications.IO.ImportPlus(s)
        If Not r.HasData Then Exit Sub
        RaiseEvent OnLinkStrategy(Me._Condition, s, r)
        ShowPanels()
    End Sub

    ''' <summary>An input the form edits (a property extension's) asks for the condition being edited.</summary>
    Private Sub DataFormInput_OnRequestAddinContext(ByRef obj As AddinEditorContext) Handles DataFormInput.OnRequestAddinContext
        obj.Current = Me._Condition
    End Sub

    Private Sub DataFormInput_OnBindCustomControl(ByRef c As Control, e As Data.PropertyInfoShell) Handles DataFormInput.OnBindCustomControl
        If Not BackTestApplication.CanOptimize(e.PropertyInfo, e.SourceObject) Then Exit Sub
        Dim h As New OptimizationHelper With {.PropertyName = e.PropertyInfo.Name, .TargetObject = e.SourceObject}
        h.UpdateIndicator()
        c = h
    End Sub

    Private Sub DataFormInput_OnUnBindCustomControl(c As Control) Handles DataFormInput.OnUnBindCustomControl
        If TypeOf c Is IDisposable Then CType(c, IDisposable).Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.DataFormCondition.Dispose()
        Me.DataFormInput.Dispose()
        Me._Condition = Nothing
    End Sub

End Class
