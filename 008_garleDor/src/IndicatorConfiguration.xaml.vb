' A WPF control for choosing strategy indicators for a chart and editing their settings. The
' IndicatorTypes list offers categories, and picking one sets StrategyType. It also fills
' Indicators with the add-ins available in that category and binds IndicatorsCharted to that
' category's collection. Add, duplicate and remove actions are routed to the collection for
' StrategyType, and each action raises events before, per item and after. Selecting a charted
' entry loads its input object into AddinSettings. Edits there are forwarded through
' OnDataChanged. Master must be assigned before the control loads, because the category handler
' reads it to build the available list.
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports garleDor.Core
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.GUI

Partial Public NotInheritable Class IndicatorConfiguration
    Inherits UserControl
    Implements IDisposable

#Region "Variables"
    Friend Addins_In_View As List(Of InputAndAddinReference)
    Friend Master As Core.MasterApplication
    Friend DisplayMode As EnumDisplayMode = EnumDisplayMode.FullDisplay
    ''' <summary>
    ''' One collection per category of charted entries. IndicatorsCharted shows whichever of the
    ''' four matches StrategyType.
    ''' </summary>
    Friend StrategySignals As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyTechnicals As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyPriceLevels As New ObservableCollection(Of InputAndAddinReference)
    Friend StrategyPatterns As New ObservableCollection(Of InputAndAddinReference)

    Private _LastSelection As Integer
    ''' <summary>
    ''' When True, AddinSettings_OnBeforeAdd skips the HidesAtChartConfiguration check.
    ''' </summary>
    Friend IgnoreHidesAtChartConfigurationAttribute As Boolean
#End Region

    Public Sub New()
        InitializeComponent()
        AddinInfoHelper1.SetTitle("Click an item to edit.")
    End Sub

#Region "Events, Properties, Delegates"
    Enum EnumDisplayMode
        FullDisplay
        Formula_Input
    End Enum
    Public Event OnDataChanged(ByVal e As Object)
    Public Event OnAddItemComplete()
    Public Event OnRemoveItemComplete()


    ''' <summary>
    ''' For a batch, OnBeforeAdd or OnBeforeRemove fires once and OnAddItem or OnRemoveItem fires
    ''' for each entry. The matching ...Complete event follows.
    ''' </summary>
    Public Event OnBeforeAdd()
    Public Event OnAddItem(r As InputAndAddinReference)
    Public Event OnRemoveItem(a As InputAndAddinReference)
    Public Event OnBeforeRemove()

    ''' <summary>
    ''' The getter and setter are asymmetric. Reading returns the live IndicatorTypes index. Writing
    ''' only stores the value, which InitTypePatterns applies on the next Init in FullDisplay mode.
    ''' </summary>
    Property LastPositionOptionSelected As Integer
        Get
            Return IndicatorTypes.SelectedIndex
        End Get
        Set(value As Integer)
            Try
                _LastSelection = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Property HideAnyColorOrPenInputOptions As Boolean

    Property ShowFormulaVariable As Boolean
    Property ShowStrategyWeightingProperty As Boolean

#End Region

#Region "Methods"
    ''' <summary>
    ''' Empties all four category collections without raising any of the remove events.
    ''' </summary>
    Public Sub ClearForm()
        StrategyPatterns.Clear()
        StrategyTechnicals.Clear()
        StrategySignals.Clear()
        StrategyPriceLevels.Clear()


    End Sub
    ''' <summary>
    ''' Runs on each Loaded. Both lists show the Title property of their items.
    ''' </summary>
    Friend Sub Init()
        Indicators.DisplayMemberPath = "Title"
        IndicatorsCharted.DisplayMemberPath = "Title"
        InitTypePatterns()
    End Sub
    ''' <summary>
    ''' Formula_Input offers a single category, so index 0 always selects Technicals.
    ''' </summary>
    Private Sub InitTypePatterns()
        IndicatorTypes.ItemsSource = SelectIndicators(DisplayMode)
        Select Case DisplayMode
            Case EnumDisplayMode.Formula_Input
                IndicatorTypes.SelectedIndex = 0
            Case EnumDisplayMode.FullDisplay
                IndicatorTypes.SelectedIndex = _LastSelection
        End Select

    End Sub

    ''' <summary>
    ''' The list order fixes the meaning of stored indices. In FullDisplay, a _LastSelection of 2
    ''' selects Patterns.
    ''' </summary>
    Private Function SelectIndicators(StrategyType As EnumDisplayMode) As IEnumerable

        Dim sources As New List(Of StrategyApplication.EnumStrategyTypes)
        Select Case DisplayMode
            Case EnumDisplayMode.Formula_Input
                sources.Add(StrategyApplication.EnumStrategyTypes.Technicals)
            Case EnumDisplayMode.FullDisplay
                sources.Add(StrategyApplication.EnumStrategyTypes.Technicals)
                sources.Add(StrategyApplication.EnumStrategyTypes.Signals)
                sources.Add(StrategyApplication.EnumStrategyTypes.Patterns)
                sources.Add(StrategyApplication.EnumStrategyTypes.Price_Levels)
        End Select
        Return sources

    End Function

    ''' <summary>
    ''' Reading uses IsChecked.Value, so the checkbox must hold True or False rather than the
    ''' indeterminate Nothing state.
    ''' </summary>
    Property CombineSignals As Boolean
        Get
            Return chkCombineSignals.IsChecked.Value
        End Get
        Set(value As Boolean)
            chkCombineSignals.IsChecked = value
        End Set
    End Property

    Property UseChartInterval As Boolean
        Get
            Return chkUseChartInterval.IsChecked.Value
        End Get
        Set(value As Boolean)
            chkUseChartInterval.IsChecked = value
        End Set
    End Property
#End Region


#Region "Indicators List"
    ''' <summary>
    ''' Holds the category currently shown. AddItems and RemoveItems use it to pick which collection
    ''' to change.
    ''' </summary>
    Private StrategyType As StrategyApplication.EnumStrategyTypes
    Private Sub IndicatorTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles IndicatorTypes.SelectionChanged
        Try
            StrategyType = IndicatorTypes.SelectedItem
            Select Case StrategyType
                Case StrategyApplication.EnumStrategyTypes.Technicals
                    Select Case DisplayMode
                        Case EnumDisplayMode.Formula_Input
                            ' Formula_Input narrows Technicals to line-trend add-ins that chart a
                            ' single series. FullDisplay drops the single-series filter.
                            Indicators.ItemsSource = (From d As AddinClassInfo In Master.Applications.Strategy.StrategyTechnicals Where d.ChartType = AddinClassInfo.EnumChartType.Line_Trend AndAlso d.ChartsMultipleSeries = False Order By d.Title).ToList
                        Case EnumDisplayMode.FullDisplay
                            Indicators.ItemsSource = (From d As AddinClassInfo In Master.Applications.Strategy.StrategyTechnicals Where d.ChartType = AddinClassInfo.EnumChartType.Line_Trend Order By d.Title).ToList

                    End Select
                    IndicatorsCharted.ItemsSource = StrategyTechnicals
                Case StrategyApplication.EnumStrategyTypes.Price_Levels
                    Indicators.ItemsSource = (From d As AddinClassInfo In Master.Applications.Strategy.StrategyPriceLevels Where d.ChartType <> AddinClassInfo.EnumChartType.Candlestick_Pattern Order By d.Title).ToList
                    IndicatorsCharted.ItemsSource = StrategyPriceLevels
                Case StrategyApplication.EnumStrategyTypes.Signals
                    Indicators.ItemsSource = (From d As AddinClassInfo In Master.Applications.Strategy.StrategySignals Where d.ChartType <> AddinClassInfo.EnumChartType.Candlestick_Pattern Order By d.Title).ToList
                    IndicatorsCharted.ItemsSource = StrategySignals
                Case StrategyApplication.EnumStrategyTypes.Patterns
                    Indicators.ItemsSource = (From d As AddinClassInfo In Master.Applications.Strategy.StrategyCandleStickPatterns Order By d.Title).ToList
                    IndicatorsCharted.ItemsSource = StrategyPatterns

            End Select

            ' Combine Signals is shown only for the Signals category.
            chkCombineSignals.Visibility = UIHelper.ToVisibilityHidden(StrategyType = StrategyApplication.EnumStrategyTypes.Signals)


        Catch ex As Exception

        End Try

    End Sub


    Private Sub AddItem_Click(sender As Object, e As RoutedEventArgs) Handles AddItem.Click
        AddItems(Indicators.SelectedItems)
    End Sub

    Private Sub RemoveItem_Click(sender As Object, e As RoutedEventArgs) Handles RemoveItem.Click
        ' The count check stops the remove events from firing on an empty selection.
        If IndicatorsCharted.SelectedItems.Count > 0 Then RemoveItems(IndicatorsCharted.SelectedItems)
    End Sub

    Private Sub RemoveAllItem_Click(sender As Object, e As RoutedEventArgs) Handles RemoveAllItem.Click
        If IndicatorsCharted.Items.Count > 0 Then RemoveItems(IndicatorsCharted.Items)
    End Sub

    ''' <summary>
    ''' Items may be IndicatorsCharted.Items or SelectedItems, which track the collection being
    ''' shrunk. Walking from the end keeps each remaining index valid. With three items, max is 2
    ''' and indices 2, 1, 0 are removed in turn, whereas a forward loop would skip entries.
    ''' </summary>
    Private Sub RemoveItems(Items As IList)
        Dim max As Int32 = Items.Count - 1
        Dim r As InputAndAddinReference
        RaiseEvent OnBeforeRemove()
        For i As Int32 = max To 0 Step -1
            r = Items(i)
            Select Case StrategyType
                Case StrategyApplication.EnumStrategyTypes.Technicals
                    StrategyTechnicals.Remove(r)
                Case StrategyApplication.EnumStrategyTypes.Price_Levels
                    StrategyPriceLevels.Remove(r)
                Case StrategyApplication.EnumStrategyTypes.Signals
                    StrategySignals.Remove(r)
                Case StrategyApplication.EnumStrategyTypes.Patterns
                    StrategyPatterns.Remove(r)
            End Select
            RaiseEvent OnRemoveItem(r)
        Next
        RaiseEvent OnRemoveItemComplete()
    End Sub

    Private Sub showAddinDescription(ai As AddinClassInfo)
        If ai Is Nothing Then
            AddinSettings.DataFormItem = Nothing
            AddinInfoHelper1.SetTitle("Select indicator to edit settings")
        Else
            AddinInfoHelper1.SetAddin(ai)
        End If
    End Sub

    ''' <summary>
    ''' Preview fires before the selection moves and even when the clicked item is already selected.
    ''' This re-shows the current item's description in cases where SelectionChanged would not fire.
    ''' </summary>
    Private Sub Indicators_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Indicators.PreviewMouseLeftButtonDown
        Indicators_SelectionChanged(sender, Nothing)
    End Sub

    Private Sub Indicators_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Indicators.SelectionChanged
        Indicators.Focus()
        AddinSettings.DataFormItem = Nothing
        showAddinDescription(Indicators.SelectedItem)
    End Sub

    Private Sub IndicatorsCharted_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles IndicatorsCharted.PreviewMouseLeftButtonDown
        IndicatorsCharted_SelectionChanged(sender, Nothing)
    End Sub

    Private Sub IndicatorsCharted_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles IndicatorsCharted.SelectionChanged
        Try
            Indicators.Focus()

        Catch ex As Exception

        End Try
        Try
            Dim r As InputAndAddinReference = IndicatorsCharted.SelectedItem
            If r Is Nothing Then
                AddinSettings.DataFormItem = Nothing

                showAddinDescription(Nothing)
            Else

                ' The input object is created on first selection and kept on the reference, so
                ' later selections reuse the same edited values.
                If r.Input Is Nothing Then r.Input = GetMaster.Applications.Strategy.GetAddinInputObject(r.Addin)
                AddinSettings.LoadAnyPublicProperty = True
                AddinSettings.ValidatePropertyBeforeAdding = True
                AddinSettings.AddinInfo = r.Addin
                AddinSettings.DataFormItem = r.Input
                r.UpdateTitle()

                showAddinDescription(r.Addin)

            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After forwarding the change, the selected charted entry recomputes its title so the list
    ''' reflects the edited settings.
    ''' </summary>
    Private Sub AddinOptions_OnDataChanged(e As Object) Handles AddinSettings.DataChanged
        RaiseEvent OnDataChanged(e)
        If IndicatorsCharted.SelectedItem IsNot Nothing Then
            Dim i As InputAndAddinReference = IndicatorsCharted.SelectedItem
            i.UpdateTitle()
        End If
    End Sub

    ''' <summary>
    ''' _disposed makes repeated calls skip the release step. Dropping ItemsSource and Master
    ''' detaches the control from the application objects.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If _disposed = False Then
            If disposing Then
                Me.IndicatorTypes.ItemsSource = Nothing
                Master = Nothing
            End If

        End If
        _disposed = True
    End Sub
    Private _disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "UI"
    Private Sub ChartConfigurationWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Init()
    End Sub

    ''' <summary>
    ''' In this handler, Cancel ends True only for properties that pass every check, and the hide
    ''' options set it to False. For a Pen property with no attributes and
    ''' HideAnyColorOrPenInputOptions set, it goes True, True, True, then False.
    ''' </summary>
    Private Sub AddinSettings_OnBeforeAdd(o As Object, ByVal ip As System.Reflection.PropertyInfo, ByRef Cancel As Boolean) Handles AddinSettings.OnBeforeAdd
        Cancel = True
        If IgnoreHidesAtChartConfigurationAttribute = False Then Cancel = System.Attribute.IsDefined(ip, GetType(garleDor.Attributes.HidesAtChartConfigurationAttribute), True) = False
        ' Properties marked ReservedHiddenUntilShown are turned to False even when
        ' IgnoreHidesAtChartConfigurationAttribute is set.
        Cancel = Cancel AndAlso System.Attribute.IsDefined(ip, GetType(garleDor.Attributes.ReservedHiddenUntilShownAttribute), True) = False
        If HideAnyColorOrPenInputOptions Then
            ' The comparison uses short type names, so any type named Color or Pen matches
            ' whatever its namespace.
            If ip.PropertyType.Name = "Color" OrElse ip.PropertyType.Name = "Pen" Then
                Cancel = False
            End If
        End If

        If Me.ShowFormulaVariable Then
            If ip.Name = "_Formula_Variable" Then
                Cancel = True
            End If
        End If

        ' When this flag is set, the result is replaced outright by whether the property carries
        ' StrategyWeightingProperty, discarding every earlier check.
        If ShowStrategyWeightingProperty Then

            Cancel = System.Attribute.IsDefined(ip, GetType(garleDor.Attributes.StrategyWeightingPropertyAttribute), True)
        End If


    End Sub

    ''' <summary>
    ''' Duplicating passes charted references to AddItems, which copies them under a new GUID
    ''' instead of building fresh ones.
    ''' </summary>
    Private Sub DuplicateItem_Click(sender As Object, e As RoutedEventArgs) Handles DuplicateItem.Click
        AddItems(IndicatorsCharted.SelectedItems)

    End Sub
    ''' <summary>
    ''' Items holds AddinClassInfo from the available list or InputAndAddinReference from the
    ''' charted list. Any exception ends the batch silently, and OnAddItemComplete is then not
    ''' raised.
    ''' </summary>
    Private Sub AddItems(Items As IList)
        Try
            If Items.Count > 0 Then
                RaiseEvent OnBeforeAdd()
                Dim r As InputAndAddinReference
                For Each o In Items
                    If TypeOf (o) Is InputAndAddinReference Then
                        ' The copy gets a new GUID so it is a separate entry from its source.
                        r = DirectCast(o, InputAndAddinReference).Copy
                        r.ReIssueGUID()
                    Else
                        r = New InputAndAddinReference(DirectCast(o, AddinClassInfo))
                    End If
                    r.Visible = True
                    Select Case StrategyType
                        Case StrategyApplication.EnumStrategyTypes.Technicals
                            StrategyTechnicals.Add(r)
                        Case StrategyApplication.EnumStrategyTypes.Price_Levels
                            StrategyPriceLevels.Add(r)
                        Case StrategyApplication.EnumStrategyTypes.Signals
                            StrategySignals.Add(r)
                        Case StrategyApplication.EnumStrategyTypes.Patterns
                            StrategyPatterns.Add(r)
                    End Select
                    RaiseEvent OnAddItem(r)

                Next

                ' Selecting the last entry fires IndicatorsCharted_SelectionChanged, so the newest
                ' addition's settings open for editing.
                IndicatorsCharted.SelectedIndex = IndicatorsCharted.Items.Count - 1

                RaiseEvent OnAddItemComplete()
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
