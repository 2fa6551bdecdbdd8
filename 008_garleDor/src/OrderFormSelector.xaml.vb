' Hosts one order-entry form inside LayoutRoot and forwards the order, quote, conditions,
' optimization flag, layout and save/load calls to it, mostly through the lazily created Form
' property. The constructor fills FormOptionsList from EnumOrderForms, letting OnCanAddFormType
' handlers veto entries, and then builds the form. Picking a combo item later rebuilds the form
' through SelectForm, which disposes the previous instance first. Change and quote events from the
' hosted form are re-raised as this control's own. IsUpdatingUI keeps combo refills from
' rebuilding the form, so SelectForm must run once explicitly after the combo is loaded.
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts.SuperSubBaseAbstract

Public NotInheritable Class OrderFormSelector
    Implements IDisposable
    Implements Interfaces.ICreateOrders
    Implements Interfaces.INewOrderForm
    Implements Interfaces.IBacktestOrderForm
    Implements Interfaces.ISaveLoad
    Implements Interfaces.ILayout
    Implements Interfaces.IFormDataChanged
    Implements Interfaces.IQuote
    Implements Interfaces.ICondition

#Region "IBacktestOrderForm"
    ''' <summary>
    ''' Raised once per enum value while the combo is filled; a handler that sets Cancel to True
    ''' keeps that value out of FormOptionsList.
    ''' </summary>
    Public Event OnCanAddFormType(ByVal i As EnumOrderForms, ByRef Cancel As Boolean)
    Public Enum EnumOrderForms
        Bracketed = 0
        Hedge_Pro = 20
    End Enum

    ''' <summary>
    ''' WithEvents lets the Handles clauses below relay this form's OnFormChanged and
    ''' OnQuoteChanged, and assigning a new instance moves those handlers to it.
    ''' </summary>
    Private WithEvents _Form As Interfaces.IBacktestOrderForm
    Private ReadOnly Property Form As Interfaces.IBacktestOrderForm
        Get
            ' The first access builds the form, so members that go through Form work before any
            ' explicit selection has been made.
            If _Form Is Nothing Then
                SelectForm()
            End If
            Return _Form
        End Get
    End Property
    ''' <summary>
    ''' Clearing the children and disposing the old form before the new one is assigned leaves only
    ''' one hosted form in LayoutRoot.
    ''' </summary>
    Public Sub SelectForm()
        LayoutRoot.Children.Clear()
        If _Form Is Nothing = False Then CType(_Form, IDisposable).Dispose()
        Dim selected = SelectedForm
        _Form = New Order_Price_Tower

        LayoutRoot.Children.Add(Form)
    End Sub
    Private _SelectedForm As EnumOrderForms = EnumOrderForms.Bracketed
    Public Property SelectedForm As EnumOrderForms
        Get
            Return _SelectedForm
        End Get
        Set(ByVal value As EnumOrderForms)

            _SelectedForm = value
        End Set
    End Property
    Public Property ShowFormSelectionOptions() As Visibility
        Get
            Return PanelFormOptions.Visibility
        End Get
        Set(ByVal value As Visibility)
            PanelFormOptions.Visibility = value
        End Set
    End Property

    Public Property Order As Abstracts.Order Implements Interfaces.ICreateOrders.Order
        Get
            Return Form.Order
        End Get
        Set(ByVal value As Abstracts.Order)
            Form.Order = value
        End Set
    End Property

#End Region
#Region "IDisposable"
    Private disposed As Boolean
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Disposes every disposable child first, then clears LayoutRoot and releases the
                ' hosted form.
                For Each i In LayoutRoot.Children
                    If TypeOf i Is IDisposable Then
                        CType(i, IDisposable).Dispose()
                    End If
                Next

                LayoutRoot.Children.Clear()
                CType(Form, IDisposable).Dispose()
                _Form = Nothing
            End If
        End If
        ' This is set outside the disposing check, so any later call skips the cleanup whether or
        ' not disposing was True.
        Me.disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region "Layout"
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        ' Read first with 0 (Bracketed) as the fallback; the SelectedIndex assignment two lines
        ' down can overwrite it through FormOptionsList_SelectionChanged.
        SelectedForm = LoadAttributeShared(e, "SelectedForm", 0)
        ShowFormSelectionOptions = LoadAttributeShared(e, "ShowFormSelectionOptions", ShowFormSelectionOptions)
        ' The fallback is the combo index whose Tag matches SelectedForm. Changing the index after
        ' construction rebuilds the form, so Form.LoadLayout below applies to the form that is
        ' actually shown.
        FormOptionsList.SelectedIndex = LoadAttributeShared(e, "FormOptionsList", IndexOfForm(SelectedForm))
        Form.LoadLayout(e)
    End Sub
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        SaveAttributeShared(e, "ShowFormSelectionOptions", ShowFormSelectionOptions)
        SaveAttributeShared(e, "SelectedForm", SelectedForm)
        SaveAttributeShared(e, "FormOptionsList", FormOptionsList.SelectedIndex)
        Form.SaveLayout(e)
    End Sub

#End Region

#Region "ISaveLoad"
    Public Sub NewForm() Implements Interfaces.INewOrderForm.NewForm
        Form.NewForm()
    End Sub

#End Region

#Region "IFormDataChanged"
    Public Event OnFormChanged() Implements Interfaces.IFormDataChanged.OnFormChanged

    ''' <summary>
    ''' Relays the hosted form's change, so listeners bound to this selector need not rebind after
    ''' SelectForm swaps forms.
    ''' </summary>
    Private Sub OnFormChanged_Handler() Handles _Form.OnFormChanged
        RaiseEvent OnFormChanged()
    End Sub

#End Region

#Region "Optimization"

    Public Property AppendOptimizationControls As Boolean Implements Interfaces.IBacktestOrderForm.AppendOptimizationControls
        Get
            Return Form.AppendOptimizationControls
        End Get
        Set(ByVal value As Boolean)
            Form.AppendOptimizationControls = value

        End Set
    End Property


#End Region

#Region "IQuote"
    Public Property Quote As Abstracts.Quote Implements Interfaces.IQuote.Quote
        Get
            Return CType(Form, Interfaces.IQuote).Quote
        End Get
        Set(ByVal value As Abstracts.Quote)
            CType(Form, Interfaces.IQuote).Quote = value
        End Set
    End Property

#End Region
    Public Sub Load(e As XElement) Implements Interfaces.ISaveLoad.Load
        CType(_Form, Interfaces.ISaveLoad).Load(e)
    End Sub
    Public Function Save() As XElement Implements Interfaces.ISaveLoad.Save
        Return CType(_Form, Interfaces.ISaveLoad).Save()
    End Function

#Region "ICondition"
    Public Property Conditions As Dictionary(Of String, Abstracts.MarketConditionSettingReference) Implements Interfaces.ICondition.Conditions
        Get
            Return Form.Conditions
        End Get
        Set(ByVal value As Dictionary(Of String, Abstracts.MarketConditionSettingReference))
            Form.Conditions = value
        End Set
    End Property

    Public Event OnQuoteChanged(obj As Abstracts.Quote) Implements Interfaces.IQuote.OnQuoteChanged
    Private Sub IQuoteFormChangedHandler(ByVal A As Abstracts.Quote) Handles _Form.OnQuoteChanged
        RaiseEvent OnQuoteChanged(A)
    End Sub


#End Region

    ''' <summary>
    ''' Starts True so that selection changes raised before the combo is first filled cannot rebuild
    ''' the form.
    ''' </summary>
    Private IsUpdatingUI As Boolean = True
#Region "Form Selector"
    Private Sub LoadComboAccounts()

        IsUpdatingUI = True

        FormOptionsList.Items.Clear()
        ' Values come in enum order, so with no vetoes the items are Bracketed (Tag 0) and then
        ' Hedge Pro (Tag 20).
        For Each i As EnumOrderForms In [Enum].GetValues(EnumOrderForms.Bracketed.GetType)
            Dim Cancel As Boolean = False
            RaiseEvent OnCanAddFormType(i, Cancel)
            If Cancel = False Then
                Dim formItem As New ComboBoxItem
                ' Underscores become spaces for display, so Hedge_Pro shows as Hedge Pro; the
                ' numeric Tag is what the selection logic reads back.
                formItem.Content = i.ToString.Replace("_", " ")
                formItem.Tag = CInt(i)
                FormOptionsList.Items.Add(formItem)
            End If
        Next


        ' Runs while IsUpdatingUI is True, so the handler records SelectedForm from item 0 but
        ' does not rebuild the form.
        If FormOptionsList.Items.Count > 0 Then FormOptionsList.SelectedIndex = 0

        IsUpdatingUI = False

    End Sub

    ''' <summary>
    ''' Maps an enum value to its combo position by Tag, so Hedge_Pro finds index 1 when both items
    ''' exist. An absent or vetoed value returns the current SelectedIndex, so a layout load leaves
    ''' the selection unchanged.
    ''' </summary>
    Private Function IndexOfForm(ByVal f As EnumOrderForms) As Integer
        For n As Integer = 0 To FormOptionsList.Items.Count - 1
            If CInt(CType(FormOptionsList.Items(n), ComboBoxItem).Tag) = CInt(f) Then Return n
        Next
        Return FormOptionsList.SelectedIndex
    End Function

    Private Sub FormOptionsList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles FormOptionsList.SelectionChanged
        If FormOptionsList.SelectedItem Is Nothing Then Return
        ' SelectedForm is updated even during refills; only the rebuild is suppressed.
        SelectedForm = CInt(FormOptionsList.SelectedItem.tag)
        If IsUpdatingUI = True Then Return
        SelectForm()
    End Sub

#End Region

#Region "Initialize"
    Public Sub New()
        InitializeComponent()
        Me.Initialize()
    End Sub
    Private Sub Initialize()
        ' Order matters here: the combo is filled and IsUpdatingUI is cleared before SelectForm
        ' builds the initial form.
        LoadComboAccounts()
        SelectForm()
    End Sub

#End Region

End Class
