' Builds a WPF input form at run time from the public properties of an object, or from a
' dictionary of parameter values, and binds each generated control two-way to its source.
' Assigning DataFormItem calls ProcessObject, which detaches this control's handlers from the
' previous object and attaches them to the new one. ProcessObject then calls BindOne or
' Bindonetest to lay out one Grid row per accepted member inside Accordion1. Each input control's
' Tag holds a ControlIndexReference naming the dependency property and converter; BindControl uses
' it to bind, and ClearFrameworkElement uses it to undo binding and handlers. Edits flow from
' per-control handlers into HandleDataFormValueChanged, which commits the value, reapplies display
' rules and raises DataChanged and OnIsDirty. When CustomForm is set, reading and writing the item
' are delegated to it and no form is generated here.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Xceed.Wpf.Toolkit
Imports garleDor.Abstracts
Imports garleDor.UI
Imports garleDor.Attributes
Imports garleDor.Data
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports garleDor.Interfaces
Imports garleDor.Tools
Imports garleDor.Windows.Dialogs
Imports garleDor.Interfaces.IImageDisplayDetails
Imports garleDor.Enums
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Windows.Controls
Imports garleDor.Speciality
Imports garleDor.Rules
Imports garleDor.Core
''' <summary>
''' Most of the implemented interfaces are request contracts: this control raises an event carrying
''' a ByRef argument, and whichever host handles it writes the answer back. With no handler
''' attached, the argument keeps its default (False, Nothing, or an empty list or context).
''' </summary>
Public NotInheritable Class DataForm
    Inherits UserControl
    Implements IChildPropertyMappingRequest
    Implements IDataForm
    Implements IHandlePropertyExtensionMapRequestNotification
    Implements IHandlePropertyExtensionMapRequestValidation
    Implements IInputPropertyExtenderHandlerTest
    Implements IInputPropertyExtenderRequest
    Implements IInquireOnSupportForSpecialityBinding
    Implements IOnCanShowPropertyExtensionControlRequest
    Implements IRequestAddinEditorContext
    Implements IRequestPropertyInfoShellValidateOfExistence
    Implements IRequestPropertyMappingReferenceValidateOfExistence
    Implements IDisposable

    ''' <summary>
    ''' InitializeComponent must run first because it creates the XAML parts (Accordion1,
    ''' ImportExport1 and the default buttons). The HandleDataFormValueChanged call that follows
    ''' sees DisplayMode NoneSelected and a Nothing _ObjectTag, so the form area and the
    ''' import/export bar both start collapsed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        HandleDataFormValueChanged()
    End Sub

    Public Event OnRequestAddinContext(ByRef obj As AddinEditorContext) Implements IRequestAddinEditorContext.OnRequestAddinContext

    ''' <summary>
    ''' Creates an empty context and raises OnRequestAddinContext so a host handler can fill or
    ''' replace it through the ByRef argument. Without a handler, the caller receives the empty
    ''' context.
    ''' </summary>
    Private Function GetContext() As AddinEditorContext Implements IRequestAddinEditorContext.GetAddinEditorContext
        Dim _r As New AddinEditorContext
        RaiseEvent OnRequestAddinContext(_r)
        Return _r
    End Function

    Friend NotifyOnAllChanges As Boolean

    Public Event BindingValidationError(ByVal sender As Object, ByVal e As System.Windows.Controls.ValidationErrorEventArgs)
    ''' <summary>
    ''' Raised only while ValidatePropertyBeforeAdding is True. A handler that sets CanAdd to False
    ''' keeps the property off the form.
    ''' </summary>
    Public Event OnBeforeAdd(ByVal e As Object, ByVal p As System.Reflection.PropertyInfo, ByRef CanAdd As Boolean)
    ''' <summary>
    ''' Raised after every reported edit, with the edited control, its Name (the property or
    ''' parameter name) and the new value.
    ''' </summary>
    Public Event OnIsDirty(ByVal sender As Object, ByVal Name As String, ByVal value As Object)
    ''' <summary>
    ''' Raised only when AppendCustomColumnsPerMember is True. A host may assign a control through
    ''' the ByRef argument; a non-Nothing result is placed in column 3 of that property's row.
    ''' </summary>
    Public Event OnBindCustomControl(ByRef c As Control, ByVal e As PropertyInfoShell)
    Public Event OnUnBindCustomControl(ByVal c As Control)
    Public Enum enumDescriptionViewerPosition
        None
        BesideLabel
    End Enum
    ''' <summary>
    ''' Only OneSelected makes Accordion1 visible (see HandleDataFormValueChanged). The other two
    ''' values collapse the form area.
    ''' </summary>
    Public Enum EnumDisplay
        NoneSelected = 0
        OneSelected = 1
        MultipleSelected = 2
    End Enum
    ''' <summary>
    ''' Report makes GetControlForProperty emit a Label for every property, so the form only
    ''' displays values.
    ''' </summary>
    Public Enum EnumDisplayStyle
        Data = 0
        Report = 1
    End Enum
    Public Property DescriptionViewerPosition As enumDescriptionViewerPosition
    Public Property ItemsSource As Object
    Public Property CommandButtonsVisibility As Visibility = Visibility.Hidden
    Public Property AutoCommit As Boolean
    Public Property CurrentIndex As Integer
    ''' <summary>
    ''' When True, MakeDefault saves silently and shows no success or failure message box.
    ''' </summary>
    Public Property HideMakeDefaultSavedMessage As Boolean
    ''' <summary>
    ''' The filter compares only the simple type name ("Color"), so any type with that name is
    ''' skipped, whatever its namespace. IgnorePens works the same way with "Pen".
    ''' </summary>
    Public Property IgnoreColors As Boolean
    Public Property IgnorePens As Boolean
    ''' <summary>
    ''' When True, each row offers the host a custom control through OnBindCustomControl. That
    ''' control shares column 3 with action buttons.
    ''' </summary>
    Public Property AppendCustomColumnsPerMember As Boolean
    ''' <summary>Widest a side title (the name left of an input) grows before it wraps.</summary>
    Public Property SideTitleMaxWidth As Double = Double.PositiveInfinity
    ''' <summary>Least width of the title column.</summary>
    Public Property NameColumnWidth As Double

    ''' <summary>
    ''' When non-Nothing, DataFormItem reads and writes go to this form instead of the generated
    ''' grid, and its DataChanged events are re-raised as this control's own.
    ''' </summary>
    Public WithEvents CustomForm As IDataForm

    Private Sub OnDataChanged(ByVal sender As Object) Handles CustomForm.DataChanged
        RaiseEvent DataChanged(sender)
    End Sub

    ''' <summary>
    ''' Two features need this. The form-level image is shown only when it is set, and its Tag is
    ''' appended to the default-settings name so that each add-in keeps its own stored defaults.
    ''' </summary>
    Public Property AddinInfo As AddinClassInfo

    ''' <summary>
    ''' Any value other than Visible shrinks the help-icon column (column 2) to one pixel. The icons
    ''' are still created and keep their tooltips.
    ''' </summary>
    Public Property ShowPropertyHelp As Visibility = Visibility.Visible

    ''' <summary>
    ''' Acts as a master switch: any value other than Visible keeps ImportExport1 collapsed,
    ''' whatever the object state (see ShowHideImportExportButtons).
    ''' </summary>
    Public Property ShowImportExportControl As Visibility = Visibility.Visible
    ''' <summary>
    ''' Reads and writes the XAML section's Visibility directly, without storing a separate value.
    ''' </summary>
    Public Property ShowImportExportControlSection As Visibility
        Get
            Return StackImportExportSection.Visibility
        End Get
        Set(ByVal value As Visibility)
            StackImportExportSection.Visibility = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only, and ShowHideLoadSaveDefaultButtons overwrites it on every DataFormItem
    ''' assignment. A value set from outside therefore lasts only until the next item is assigned.
    ''' </summary>
    Public WriteOnly Property ShowMakeDefaultButton As Boolean
        Set(ByVal value As Boolean)
            btnMakeDefault.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property
    Public WriteOnly Property ShowLoadDefaultButton As Boolean
        Set(ByVal value As Boolean)
            btnLoadDefault.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property
    Public Sub CancelEdit()
    End Sub

    ''' <summary>
    ''' Assigning the same object again (DataFormItem = DataFormItem) rebuilds the entire form.
    ''' ReDrawForm, import, paste and default loading rely on that to show fresh values.
    ''' </summary>
    Public Property DataFormItem As Object Implements IDataForm.DataFormItem
        Get
            If CustomForm Is Nothing Then Return _ObjectTag Else Return CustomForm.DataFormItem
        End Get
        Set(ByVal value As Object)
            If CustomForm Is Nothing Then
                If value Is Nothing Then
                    ClearForm()
                    _ObjectTag = Nothing
                Else
                    Me.ProcessObject(value)
                    _ObjectTag = value

                End If
            Else
                CustomForm.DataFormItem = value
            End If
            ' Runs after both paths, including delegation to CustomForm. Both button sets
            ' therefore always reflect the item just assigned.
            ShowHideImportExportButtons()
            ShowHideLoadSaveDefaultButtons()
        End Set
    End Property

    Private _processedProperties As New Dictionary(Of String, Boolean)
    Private _prc_Obj_old As String
    Private _prc_Prop_old As String

    Private _DisplayMode As EnumDisplay = EnumDisplay.NoneSelected
    ''' <summary>
    ''' The setter reruns HandleDataFormValueChanged, so Accordion1 visibility follows every mode
    ''' change immediately.
    ''' </summary>
    Friend Property DisplayMode As EnumDisplay
        Get
            Return _DisplayMode
        End Get
        Set(ByVal value As EnumDisplay)
            _DisplayMode = value
            HandleDataFormValueChanged()
        End Set
    End Property
    Friend Property DisplayStyle As EnumDisplayStyle = EnumDisplayStyle.Data

    ''' <summary>
    ''' The object currently shown. The attach/detach helpers subscribe to its events, and handlers
    ''' cast it to optional interfaces. ProcessObject(Nothing) detaches from it but does not clear
    ''' it.
    ''' </summary>
    Private _ObjectTag As Object
    ''' <summary>
    ''' True when the shown object implements IGenerateDataFormDisplayRules. It gates both the
    ''' collection of DisplayTriggers and every ApplyDisplayRule call.
    ''' </summary>
    Private _IsBaseSetupInterface As Boolean
    Private _ContainsIDataFormDisplayImagePerForm As Boolean
    ''' <summary>
    ''' Reset to False for each object; the host then sets it through
    ''' OnInquireOnSupportForSpecialityBinding. While True, binding creates CustomBindingPivot items
    ''' and clearing removes them.
    ''' </summary>
    Private _NeedTocheckAllBaseAbstractRequestMultiSelected As Boolean
    ''' <summary>
    ''' A property with no Display, Bindable or HideFormMember attribute is shown only when this is
    ''' True and SuperSubBaseAbstract.CanReadWrite accepts it.
    ''' </summary>
    Friend LoadAnyPublicProperty As Boolean = False
    Friend ValidatePropertyBeforeAdding As Boolean = False
    ''' <summary>
    ''' Each control receives its own copy of this value through CloneThickness, so no two elements
    ''' share one Thickness instance.
    ''' </summary>
    Public Property ControlsMargin As New Thickness(4)
    ''' <summary>
    ''' Maps a property name to its shell for properties marked FormDisplayTrigger. A change to a
    ''' control with that name reapplies that property's display rule. Dictionary.Add throws on a
    ''' repeated name; the row builder's Try catches it, and the rest of that row is not built.
    ''' </summary>
    Friend DisplayTriggers As New Dictionary(Of String, PropertyInfoShell)
    ''' <summary>
    ''' Filled by the host through OnInputPropertyExtenderRequest each time an extension menu opens.
    ''' It is cleared before every request and on every ProcessObject.
    ''' </summary>
    Private PropertyExtenderMappings As New List(Of InputPropertyExtender)
    ''' <summary>
    ''' Holds one shell per property of the current object, including shells later filtered out.
    ''' Shells are disposed in ClearPropertyInfoShellCollection. ClearFrameworkElement looks shells
    ''' up here by control name, so this list must outlive the controls' unbinding.
    ''' </summary>
    Private PropertyInfoShellCollection As New List(Of PropertyInfoShell)
    Private _FormGrid As New Grid
    ''' <summary>
    ''' Holds the most recently created Image, either a row's help icon or the form-level picture.
    ''' ReDrawFormImage updates it in place and runs only while it is non-Nothing.
    ''' </summary>
    Private _DataFormImage As Image
    Private WithEvents TriggerMenu As New MenuExtended
    ''' <summary>
    ''' Pivots are added by the host in OnSetSpecialityBindingSource. HandleDataFormValueChanged
    ''' refreshes them, and they are disposed whenever a grid's content is cleared.
    ''' </summary>
    Private __CustomBindingPivotList As New List(Of CustomBindingPivot)

    ''' <summary>
    ''' ClearGridContent has to run first because ClearFrameworkElement reads each control's Tag to
    ''' clear its binding. Only afterwards are tags nulled, ComboBox items dropped and each child
    ''' handed to ToolSet.Dispose before the grid is emptied.
    ''' </summary>
    Private Sub ClearGrid(ByVal g As Grid)
        ClearGridContent(g)
        g.Children.Cast(Of FrameworkElement).ToList.ForEach(Sub(c)
                                                                If TypeOf c Is Control Then CType(c, Control).Tag = Nothing
                                                                If TypeOf c Is ComboBox Then CType(c, ComboBox).Items.Clear()
                                                                ToolSet.Dispose(c)
                                                            End Sub)
        g.Children.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing while CustomForm is set. Otherwise it unbinds and disposes every child of every
    ''' Grid in Accordion1, then removes the grids, leaving the accordion empty for the next
    ''' BindOne.
    ''' </summary>
    Private Sub ClearForm()
        If CustomForm Is Nothing Then
            Accordion1.Children.Cast(Of Grid).ToList.ForEach(Sub(g)
                                                                 If TypeOf g Is Grid Then ClearGrid(g)
                                                                 g.Children.Clear()
                                                             End Sub)
            Accordion1.Children.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Unbinds the controls while PropertyInfoShellCollection is still filled, because
    ''' ClearFrameworkElement looks up shells by name, and only then disposes the shells. The grids
    ''' stay in Accordion1; ClearForm removes them.
    ''' </summary>
    Public Sub DeSelectAll()
        ClearAccordionContent()
        DisplayMode = EnumDisplay.NoneSelected
        ClearPropertyInfoShellCollection()
        TriggerMenu?.Clear()
    End Sub

    Private Sub ClearPropertyInfoShellCollection()
        For Each it In PropertyInfoShellCollection
            it.Dispose()
        Next
        PropertyInfoShellCollection.Clear()
    End Sub

    ''' <summary>
    ''' With Nothing, it detaches every handler from the old object and clears the view, but keeps
    ''' _ObjectTag. With an object, it detaches from the old one before replacing _ObjectTag,
    ''' because the detach helpers read that field. It then records interface flags, attaches to the
    ''' new object, asks the host about speciality binding and sets OneSelected so the accordion
    ''' shows. Finally it builds the rows.
    ''' </summary>
    Friend Sub ProcessObject(ByVal l As Object)
        DisplayTriggers.Clear()
        PropertyExtenderMappings.Clear()
        If l Is Nothing Then
            HandleDataFormBindingSwitch(_ObjectTag, False)
            HandleReferenceValidateOfExistenceSwitch(_ObjectTag, False)
            HandleRedrawRequests(_ObjectTag, False)
            HandleOnRequestFormLevelImageRedraw(_ObjectTag, False)
            HandleFormAddinContextRequests(_ObjectTag, False)
            DeSelectAll()
            DisplayMode = EnumDisplay.NoneSelected
        Else
            DeSelectAll()
            HandleDataFormBindingSwitch(_ObjectTag, False)
            HandleReferenceValidateOfExistenceSwitch(_ObjectTag, False)
            HandleRedrawRequests(_ObjectTag, False)
            HandleOnRequestFormLevelImageRedraw(_ObjectTag, False)
            HandleFormAddinContextRequests(_ObjectTag, False)
            _ObjectTag = l
            _IsBaseSetupInterface = TypeOf l Is IGenerateDataFormDisplayRules
            _ContainsIDataFormDisplayImagePerForm = TypeOf l Is IDataFormDisplayImagePerForm
            ' DeSelectAll has already unbound the old controls. ClearForm now removes their grids
            ' so the new layout starts with an empty Accordion1.
            ClearForm()
            HandleDataFormBindingSwitch(_ObjectTag, True)
            HandleReferenceValidateOfExistenceSwitch(_ObjectTag, True)
            HandleRedrawRequests(_ObjectTag, True)
            HandleOnRequestFormLevelImageRedraw(_ObjectTag, True)
            HandleFormAddinContextRequests(_ObjectTag, True)
            _NeedTocheckAllBaseAbstractRequestMultiSelected = False
            ' The flag was reset just above, so it stays False unless a host handler sets it
            ' through the ByRef argument.
            RaiseEvent OnInquireOnSupportForSpecialityBinding(l, _NeedTocheckAllBaseAbstractRequestMultiSelected)
            DisplayMode = EnumDisplay.OneSelected

            ' Dictionaries of parameter values get the three-column parameter layout. Every other
            ' object is laid out from its public properties.
            If TypeOf l Is IDictionary(Of System.Reflection.ParameterInfo, Object) Then
                Me.Bindonetest(CType(l, Dictionary(Of System.Reflection.ParameterInfo, Object)))
            Else
                BindOne(Nothing, l, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same pattern appears in the four helpers that follow: B True subscribes, B False
    ''' unsubscribes, and a Nothing or non-implementing object is ignored. ProcessObject and Dispose
    ''' always call the False form before any new subscription, so a handler is not attached twice
    ''' to one object.
    ''' </summary>
    Private Sub HandleFormAddinContextRequests(ByVal A As Object, ByVal B As Boolean)
        If A IsNot Nothing Then
            If TypeOf A Is IRequestAddinEditorContext Then
                If B Then
                    AddHandler CType(A, IRequestAddinEditorContext).OnRequestAddinContext, AddressOf HandleOnRequestFormContextRequestByForm
                Else
                    RemoveHandler CType(A, IRequestAddinEditorContext).OnRequestAddinContext, AddressOf HandleOnRequestFormContextRequestByForm
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards the shown object's context request to this control's own event, so the host that
    ''' answers the form also answers the object, through the same ByRef context.
    ''' </summary>
    Private Sub HandleOnRequestFormContextRequestByForm(ByRef obj As AddinEditorContext)
        RaiseEvent OnRequestAddinContext(obj)
    End Sub

    Private Sub HandleRedrawRequests(ByVal A As Object, ByVal B As Boolean)
        If A IsNot Nothing Then
            If TypeOf A Is IRequestFormRedraw Then
                If B Then
                    AddHandler CType(A, IRequestFormRedraw).OnRequestFormRedraw, AddressOf OnFormRedrawRequested
                Else
                    RemoveHandler CType(A, IRequestFormRedraw).OnRequestFormRedraw, AddressOf OnFormRedrawRequested
                End If
            End If
        End If
    End Sub

    Private Sub HandleOnRequestFormLevelImageRedraw(ByVal A As Object, ByVal B As Boolean)
        If A IsNot Nothing Then
            If TypeOf A Is IRequestFormLevelImageRedraw Then
                If B Then
                    AddHandler CType(A, IRequestFormLevelImageRedraw).OnRequestFormLevelImageRedraw, AddressOf OnFormLevelImageRedrawRequested
                Else
                    RemoveHandler CType(A, IRequestFormLevelImageRedraw).OnRequestFormLevelImageRedraw, AddressOf OnFormLevelImageRedrawRequested
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke defers the rebuild until the object has finished raising its event. A
    ''' synchronous rebuild would detach and reattach handlers on that object while it is still
    ''' inside the raise.
    ''' </summary>
    Private Sub OnFormRedrawRequested(ByVal sender As Object)
        Me.Dispatcher.BeginInvoke(New Action(Sub() ReDrawForm()))
    End Sub

    ''' <summary>
    ''' Runs synchronously because only the form-level image is refreshed; no handlers or rows are
    ''' replaced.
    ''' </summary>
    Private Sub OnFormLevelImageRedrawRequested(ByVal sender As Object)
        ReDrawFormImage()
    End Sub

    Private Sub HandleDataFormBindingSwitch(ByVal A As Object, ByVal B As Boolean)

        If A IsNot Nothing Then
            If TypeOf A Is IChildPropertyMappingRequest Then
                If B Then
                    AddHandler CType(A, IChildPropertyMappingRequest).OnChildPropertyMappingRequest, AddressOf HandleOnChildPropertyMappingRequest
                Else
                    RemoveHandler CType(A, IChildPropertyMappingRequest).OnChildPropertyMappingRequest, AddressOf HandleOnChildPropertyMappingRequest
                End If
            End If
        End If

    End Sub

    Private Sub HandleReferenceValidateOfExistenceSwitch(ByVal A As Object, ByVal B As Boolean)

        If A IsNot Nothing Then
            If TypeOf A Is IRequestPropertyMappingReferenceValidateOfExistence Then
                If B Then
                    AddHandler CType(A, IRequestPropertyMappingReferenceValidateOfExistence).OnRequestPropertyMappingReferenceValidateOfExistence, AddressOf HandleOnRequestPropertyMappingReferenceValidateOfExistence
                Else
                    RemoveHandler CType(A, IRequestPropertyMappingReferenceValidateOfExistence).OnRequestPropertyMappingReferenceValidateOfExistence, AddressOf HandleOnRequestPropertyMappingReferenceValidateOfExistence
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Forwards the object's existence query to the host. If a host handler throws, the answer
    ''' becomes False instead of propagating to the object.
    ''' </summary>
    Public Sub HandleOnRequestPropertyMappingReferenceValidateOfExistence(ByVal e As PropertyMappingReference, ByRef exist As Boolean)
        Try
            RaiseEvent OnRequestPropertyMappingReferenceValidateOfExistence(e, exist)
        Catch ex As Exception
            exist = False
        End Try

    End Sub
    ''' <summary>
    ''' Forwards the object's mapping request to the host; exceptions thrown by host handlers are
    ''' discarded.
    ''' </summary>
    Public Sub HandleOnChildPropertyMappingRequest(ByVal e As PropertyMappingReference)
        Try
            RaiseEvent OnChildPropertyMappingRequest(e)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lays out a dictionary keyed by parameter in three columns: an auto-width title, an 18-pixel
    ''' gap and the input. Rows are sorted by parameter name. Values are preloaded into the controls
    ''' by GetControlForParameter, not bound.
    ''' </summary>
    Private Sub Bindonetest(ByVal a As Dictionary(Of System.Reflection.ParameterInfo, Object))
        Dim g As New Grid
        With g
            .Margin = New Thickness(6)
            .Background = New SolidColorBrush(Colors.Transparent)
            .HorizontalAlignment = HorizontalAlignment.Center
            .VerticalAlignment = VerticalAlignment.Top
        End With

        g.ColumnDefinitions.Add(New ColumnDefinition)
        g.ColumnDefinitions.Add(New ColumnDefinition)
        g.ColumnDefinitions.Add(New ColumnDefinition)
        With g.ColumnDefinitions(0)
            .Width = New GridLength(1, GridUnitType.Auto)
        End With
        With g.ColumnDefinitions(1)
            .Width = New GridLength(18)
        End With

        With g.ColumnDefinitions(g.ColumnDefinitions.Count - 1)
            .Width = New GridLength(200, GridUnitType.Auto)
        End With

        Dim thisControl As Control = Nothing, index As Integer, TitleBlock As TextBlock, Title As String = Nothing
        Dim AtLateOneControlAdded As Boolean = True

        ' OrderBy plus ToList fixes the row order before any control is created. For example,
        ' parameters Stop, Limit and Count produce the rows Count, Limit and Stop.
        For Each p As KeyValuePair(Of System.Reflection.ParameterInfo, Object) In a.OrderBy(Function(x) x.Key.Name).ToList

            ' Nothing means the parameter type has no control mapping. That parameter gets no row
            ' and no title.
            thisControl = Me.GetControlForParameter(p.Key, a)
            If thisControl IsNot Nothing Then
                AtLateOneControlAdded = True
                g.RowDefinitions.Add(New RowDefinition())
                index = g.RowDefinitions.Count - 1
                With g.RowDefinitions(index)
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With

                With thisControl
                    .Margin = CloneThickness(ControlsMargin)
                    .HorizontalAlignment = HorizontalAlignment.Left
                End With
                If AtLateOneControlAdded Then
                    Grid.SetColumn(thisControl, g.ColumnDefinitions.Count - 1)
                Else
                    Grid.SetColumnSpan(thisControl, g.ColumnDefinitions.Count)
                End If


                Grid.SetRow(thisControl, index)
                g.Children.Add(thisControl)

                Try
                    ' IgnoreBinding is True, so no Binding is created and only change handlers are
                    ' attached. Edits are reported through DataChanged and OnIsDirty but are never
                    ' written back into the dictionary.
                    BindControl(thisControl, a, thisControl.Tag, True)
                Catch

                End Try

                If AtLateOneControlAdded Then
                    TitleBlock = New TextBlock
                    Title = Nothing
                    ' The title is the parameter name with underscores turned into spaces; for
                    ' example, Start_Date becomes "Start Date".
                    If Title = Nothing Then Title = p.Key.Name.Replace("_", " ")
                    With TitleBlock
                        .Text = Title
                        .Margin = CloneThickness(ControlsMargin)
                        .HorizontalAlignment = HorizontalAlignment.Right
                    End With
                    Grid.SetColumn(TitleBlock, 0)
                    Grid.SetRow(TitleBlock, index)
                    g.Children.Add(TitleBlock)
                End If
            End If
        Next

        Accordion1.Children.Add(g)

    End Sub


    ''' <summary>
    ''' Builds one row per accepted property. The columns are: 1 title, 2 help icon, 3 custom
    ''' control or action button, 4 input, 6 extension indicator. Shells are created first, the
    ''' object's pre-binding hook runs, then shells are filtered, sorted and turned into rows.
    ''' Afterwards the optional form-level image is added and the display rules are applied.
    ''' </summary>
    Private Sub BindOne(ByVal pi As System.Reflection.PropertyInfo, ByVal d As Object, ByVal IsMultipleSelection As Boolean)
        ' The field and the local variable refer to the same new grid. Replacing the field on each
        ' call discards the previous object's grid reference.
        _FormGrid = New Grid
        Dim formGrid As Grid = _FormGrid, rowIndex As Integer
        Dim HasPropertyMappingHandler As Boolean

        With formGrid
            .Margin = New Thickness(6)
            .Background = New SolidColorBrush(Colors.Transparent)
            .HorizontalAlignment = HorizontalAlignment.Center
            .VerticalAlignment = VerticalAlignment.Top
        End With

        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        With formGrid.ColumnDefinitions(0)
            .Width = New GridLength(1, GridUnitType.Auto)
        End With
        With formGrid.ColumnDefinitions(1)
            .Width = New GridLength(1, GridUnitType.Auto)
            ' A minimum title width keeps inputs aligned across forms whose titles differ in
            ' length.
            .MinWidth = NameColumnWidth
        End With
        With formGrid.ColumnDefinitions(2)
            .Width = New GridLength(1, GridUnitType.Auto)
            If ShowPropertyHelp <> Visibility.Visible Then .Width = New GridLength(1)
        End With
        With formGrid.ColumnDefinitions(3)
            .Width = New GridLength(1, GridUnitType.Auto)
        End With
        With formGrid.ColumnDefinitions(4)
            .Width = New GridLength(200, GridUnitType.Auto)
        End With
        With formGrid.ColumnDefinitions(5)
            .Width = New GridLength(1, GridUnitType.Auto)
        End With

        ' The host reports through the ByRef flag whether a property-extender handler exists.
        ' Without one, no row gets an extension indicator.
        RaiseEvent OnInputPropertyExtenderHandlerTest(d, HasPropertyMappingHandler)

        ' This seventh column is always the last one, which is where AddExtensionControl places
        ' the indicator.
        formGrid.ColumnDefinitions.Add(New ColumnDefinition)
        With formGrid.ColumnDefinitions.Last
            .Width = New GridLength(16, GridUnitType.Auto)
        End With



        Dim thisControl As Control = Nothing
        Dim Title As String = Nothing
        Dim TitlePropertyInfo As DisplayAttribute = Nothing
        Dim order As Integer = 1
        Dim _counter As Integer = 1
        ' The input sits in column 4. AddActionButton places its button one column to the left, in
        ' column 3.
        Dim _1stColumnIndexForInputItem As Integer = 4
        Dim AtLateOneControlAdded As Boolean = True
        ' Holds the title of the last separator emitted. A new header appears only when the title
        ' changes, so consecutive rows sharing a title share one header. For example, rows A and B
        ' marked "General" followed by C marked "Colors" give headers before A and before C only.
        Dim _LastFormSeparator As String = Nothing
        Dim CanAdd As Boolean
        Dim _thisFormSeparator As FormSeparatorAttribute
        Dim _addedFormSeparator As Boolean
        Dim _TitleBlock As TextBlock
        Dim CreateMultipleProperties As Boolean = TypeOf d Is IDataFormGenerateMultipleProperties
        Dim AllowsActionControl As Boolean = TypeOf d Is IDataformSupportActionButtonResponse
        Dim AltersFormSeparator As Boolean = TypeOf d Is IDataFormAltersFormSeparator

        ' Each public property becomes one shell. A property carrying
        ' DataFormGenerateMulitplePropertiesAttribute on an object implementing
        ' IDataFormGenerateMultipleProperties expands into whatever shells the object generates,
        ' and those may point at a different SourceObject.
        For Each thisPropertyInfo As System.Reflection.PropertyInfo In d.GetType.GetProperties()

            If CreateMultipleProperties AndAlso Attribute.IsDefined(thisPropertyInfo, GetType(DataFormGenerateMulitplePropertiesAttribute), True) Then
                PropertyInfoShellCollection.AddRange(CType(d, IDataFormGenerateMultipleProperties).GenerateMultipleProperties(thisPropertyInfo).ToList)
            Else
                PropertyInfoShellCollection.Add(New PropertyInfoShell(thisPropertyInfo, d))
            End If
        Next

        Try
            ' The hook runs after all shells exist but before filtering and control creation, so
            ' the object can adjust shell state first. Its exceptions are discarded.
            If TypeOf d Is IHandleOnBeforeDataFormBinding Then CType(d, IHandleOnBeforeDataFormBinding).OnBeforeDataFormBinding()
        Catch
        End Try

        ' The checks run in this order: host veto, Color and Pen filters, HideFormMember,
        ' Bindable, Display, then LoadAnyPublicProperty with CanReadWrite. Because Bindable is
        ' checked before Display, a property with Display and Bindable(False) stays hidden. Any
        ' exception counts as rejection.
        Dim ProcessValidationForPropertyShellAddOn As Func(Of PropertyInfoShell, Boolean) =
            Function(p As PropertyInfoShell) As Boolean
                Try
                    ' CanAdd is a captured local shared by all calls, so it must be reset to True
                    ' for each property before the host sees it.
                    CanAdd = True
                    If ValidatePropertyBeforeAdding Then RaiseEvent OnBeforeAdd(p.SourceObject, p, CanAdd)
                    If IgnoreColors AndAlso p.PropertyType.Name = "Color" Then CanAdd = False
                    If IgnorePens AndAlso p.PropertyType.Name = "Pen" Then CanAdd = False
                    If CanAdd Then
                        If Attribute.IsDefined(p, GetType(HideFormMemberAttribute), True) Then Return False
                        If Attribute.IsDefined(p, GetType(System.ComponentModel.BindableAttribute), True) Then Return CType(Attribute.GetCustomAttribute(p, GetType(System.ComponentModel.BindableAttribute), True), System.ComponentModel.BindableAttribute).Bindable
                        If Attribute.IsDefined(p, GetType(DisplayAttribute), True) Then Return True
                        If LoadAnyPublicProperty Then Return SuperSubBaseAbstract.CanReadWrite(p)
                    End If
                Catch ex As Exception
                End Try
                Return False
            End Function

        Dim ProcessSortOrderForPropertyShellCollection As Func(Of PropertyInfoShell, Integer) =
            Function(p As PropertyInfoShell) As Integer
                Try
                    _counter += 1
                    order = _counter
                    TitlePropertyInfo = CType(Attribute.GetCustomAttribute(p, GetType(DisplayAttribute), True), DisplayAttribute)
                    order = If(TitlePropertyInfo?.GetOrder().HasValue, TitlePropertyInfo.Order, 1)
                    If p.Sort_Order > 0 Then order = p.Sort_Order
                    Return order
                Catch ex As Exception
                    Return order
                End Try
            End Function

        ' Builds one row for one shell: control, trigger registration, optional separator above,
        ' row definition, input, extension indicator, action button, binding, custom column, help
        ' icon, title and optional separator below. A Nothing control means no row at all.
        Dim PropertyInfoShellAddOn As Action(Of PropertyInfoShell) =
            Sub(propertyShell As PropertyInfoShell)
                Try
                    thisControl = Me.GetControlForProperty(propertyShell, propertyShell.SourceObject)
                    If thisControl IsNot Nothing Then

                        If _IsBaseSetupInterface Then
                            ' Registered only when the object supplies display rules, because
                            ' ApplyDisplayRule needs IGenerateDataFormDisplayRules on the shell's
                            ' source object.
                            If Attribute.IsDefined(propertyShell, GetType(FormDisplayTrigger), True) Then DisplayTriggers.Add(propertyShell.Name, propertyShell)
                        End If

                        AtLateOneControlAdded = True
                        _thisFormSeparator = Nothing
                        _addedFormSeparator = False
                        ' A shell can request a separator through the attribute or through its own
                        ' custom separator, and HideOriginalSeparator suppresses either one.
                        If (Attribute.IsDefined(propertyShell, GetType(FormSeparatorAttribute), True) OrElse propertyShell.UseCustomSeparator) And Not propertyShell.HideOriginalSeparator Then

                            If propertyShell.UseCustomSeparator Then
                                _thisFormSeparator = propertyShell.GetCustomFormSeparatorAttribute
                            Else
                                _thisFormSeparator = CType(Attribute.GetCustomAttribute(propertyShell, GetType(FormSeparatorAttribute), True), FormSeparatorAttribute)
                            End If

                            ' Only attribute-declared separators are offered to the object for
                            ' adjustment, and only for properties marked
                            ' DataFormAltersFormSeparatorAttribute on an object implementing
                            ' IDataFormAltersFormSeparator.
                            If Not propertyShell.UseCustomSeparator AndAlso AltersFormSeparator AndAlso Attribute.IsDefined(propertyShell, GetType(DataFormAltersFormSeparatorAttribute), True) Then
                                CType(propertyShell.SourceObject, IDataFormAltersFormSeparator).ProcessAltersFormSeparator(propertyShell, _thisFormSeparator)
                            End If


                            ' A header is emitted when its title differs from the previous one, or
                            ' when no title has been recorded yet. VB string equality treats
                            ' Nothing and "" as equal, so an empty previous title also counts as
                            ' none.
                            If _thisFormSeparator.Title <> _LastFormSeparator OrElse _LastFormSeparator = Nothing Then
                                _addedFormSeparator = True
                                If Not _thisFormSeparator.ShowBelow Then AddSpacer(formGrid, _thisFormSeparator)
                                _LastFormSeparator = _thisFormSeparator.Title
                            End If
                        End If

                        ' The row is named "Row" plus the property name. ApplyDisplayRule finds
                        ' rows to hide or show by that name.
                        formGrid.RowDefinitions.Add(New RowDefinition)
                        rowIndex = formGrid.RowDefinitions.Count - 1
                        With formGrid.RowDefinitions(rowIndex)
                            .Height = New GridLength(1, GridUnitType.Auto)
                            .Name = "Row" & propertyShell.Name
                        End With

                        With thisControl
                            .Margin = CloneThickness(ControlsMargin)
                            .HorizontalAlignment = HorizontalAlignment.Left
                        End With

                        Grid.SetColumn(thisControl, _1stColumnIndexForInputItem)
                        Grid.SetRow(thisControl, rowIndex)

                        formGrid.Children.Add(thisControl)

                        ' HasPropertyMappingHandler only enables the indicator.
                        ' AddExtensionControl still asks the host per property whether to show it.
                        If HasPropertyMappingHandler Then
                            AddExtensionControl(formGrid, rowIndex, _1stColumnIndexForInputItem, thisControl, propertyShell, propertyShell.SourceObject)
                        End If
                        ' Both conditions are required: the form object must implement
                        ' IDataformSupportActionButtonResponse, which receives the clicks, and the
                        ' property must carry ActionButtonAttribute.
                        If AllowsActionControl AndAlso Attribute.IsDefined(propertyShell, GetType(ActionButtonAttribute), True) Then
                            AddActionButton(formGrid, rowIndex, _1stColumnIndexForInputItem, thisControl, propertyShell, propertyShell.SourceObject)
                        End If


                        Try
                            ' Binds to the shell's own SourceObject rather than d, because
                            ' generated shells may belong to another object. A binding failure is
                            ' discarded, so the row still gets its title and help icon.
                            BindControl(thisControl, propertyShell.SourceObject, thisControl.Tag, False, propertyShell)

                        Catch ex As Exception


                        End Try
                        If AppendCustomColumnsPerMember Then
                            Dim _userControl As Control = Nothing
                            BindCustomControl(_userControl, propertyShell)
                            If _userControl IsNot Nothing Then
                                Grid.SetColumn(_userControl, 3)
                                Grid.SetRow(_userControl, rowIndex)
                                formGrid.Children.Add(_userControl)
                            End If
                        End If


                        ' The help text is the shell's Description when set, otherwise Display's
                        ' description. An icon appears only when the resulting text is non-empty.
                        If Attribute.IsDefined(propertyShell, GetType(DisplayAttribute), True) OrElse propertyShell.Description <> Nothing Then
                            If propertyShell.Description = Nothing Then Title = CType(Attribute.GetCustomAttribute(propertyShell, GetType(DisplayAttribute), True), DisplayAttribute).GetDescription
                            If propertyShell.Description <> Nothing Then Title = propertyShell.Description
                            If Title <> Nothing Then
                                _DataFormImage = New Image
                                With _DataFormImage
                                    .Width = 16
                                    .Height = 16
                                    ' A pack URI loads the icon from the application's compiled
                                    ' resources.
                                    .Source = New ImageSourceConverter().ConvertFromString(String.Format("pack://application:,,,/Resources/Graphics/{0}", "Info_16.png"))
                                    .ToolTip = New ToolTip
                                    .Cursor = Cursors.Help

                                End With
                                With CType(_DataFormImage.ToolTip, ToolTip)
                                    .Content = New TextBlock
                                End With
                                With CType(_DataFormImage.ToolTip.Content, TextBlock)
                                    .MaxWidth = 150
                                    .TextWrapping = TextWrapping.Wrap
                                    .Text = Title
                                End With

                                Grid.SetColumn(_DataFormImage, 2)
                                Grid.SetRow(_DataFormImage, rowIndex)
                                formGrid.Children.Add(_DataFormImage)

                            End If
                        End If
                        ' The title is Display.Name, overridden by the shell's Title, falling back
                        ' to the property name with underscores as spaces. Prefix and suffix are
                        ' then joined with spaces; for example, name Stop_Loss with prefix Long
                        ' gives "Long Stop Loss".
                        If AtLateOneControlAdded OrElse propertyShell.Title <> Nothing Then
                            _TitleBlock = New TextBlock
                            Title = Nothing
                            If Attribute.IsDefined(propertyShell, GetType(DisplayAttribute), True) Then Title = CType(Attribute.GetCustomAttribute(propertyShell, GetType(DisplayAttribute), True), DisplayAttribute).Name

                            If propertyShell.Title <> Nothing Then Title = propertyShell.Title
                            If Title = Nothing Then Title = propertyShell.Name.Replace("_", " ")

                            If propertyShell.TitlePrefix <> Nothing Then
                                Title = propertyShell.TitlePrefix & " " & Title
                            End If
                            If propertyShell.TitleSuffix <> Nothing Then
                                Title = Title & " " & propertyShell.TitleSuffix
                            End If

                            With _TitleBlock
                                .Text = Title
                                .Margin = CloneThickness(ControlsMargin)
                                .HorizontalAlignment = HorizontalAlignment.Right
                                ' Titles longer than SideTitleMaxWidth wrap onto further lines
                                ' instead of widening column 1.
                                .MaxWidth = SideTitleMaxWidth
                                .TextWrapping = TextWrapping.Wrap
                            End With
                            Grid.SetColumn(_TitleBlock, 1)
                            Grid.SetRow(_TitleBlock, rowIndex)
                            formGrid.Children.Add(_TitleBlock)
                        End If


                        ' _addedFormSeparator is True only when a new header was due for this row,
                        ' so a ShowBelow separator also appears once per title change.
                        If _addedFormSeparator AndAlso _thisFormSeparator.ShowBelow Then
                            AddSpacer(formGrid, _thisFormSeparator)
                        End If


                    End If
                Catch ex As Exception
                End Try
            End Sub

        ' The chain filters, sorts, materializes and then builds rows in order. Separator grouping
        ' and row indices therefore follow the sorted order, not declaration order. Errors inside
        ' one row are caught in the lambda, so the remaining rows are still built.
        PropertyInfoShellCollection.Where(ProcessValidationForPropertyShellAddOn).OrderBy(ProcessSortOrderForPropertyShellCollection).ToList.ForEach(PropertyInfoShellAddOn)

        ' The form grid is always Accordion1's first child. ApplyDisplayRule and
        ' FormSeparator_OnToggle read rows from Children(0).
        Accordion1.Children.Add(formGrid)
        ' Accordion1's two auto columns and single row are created only on the first build,
        ' because ClearForm removes children but keeps these definitions. The form sits in column
        ' 0 and the optional image in column 1.
        If Accordion1.ColumnDefinitions.Count = 0 Then

            Accordion1.ColumnDefinitions.Add(New ColumnDefinition)
            With Accordion1.ColumnDefinitions(Accordion1.ColumnDefinitions.Count - 1)
                .Width = New GridLength(1, GridUnitType.Auto)
            End With
            Accordion1.ColumnDefinitions.Add(New ColumnDefinition)
            With Accordion1.ColumnDefinitions(Accordion1.ColumnDefinitions.Count - 1)
                .Width = New GridLength(1, GridUnitType.Auto)
            End With
            Accordion1.RowDefinitions.Add(New RowDefinition)
            With Accordion1.RowDefinitions(0)
                .Height = New GridLength(1, GridUnitType.Auto)
            End With

        End If

        ' A form-level image needs both the interface on the object and AddinInfo. The object
        ' returns the image details for that add-in, and any failure leaves the form without an
        ' image.
        If _ContainsIDataFormDisplayImagePerForm AndAlso AddinInfo IsNot Nothing Then
            Try
                Dim _ImageDetails As ImageDisplayDetails = CType(d, IDataFormDisplayImagePerForm).GetImageDisplayDetailsPerForm(Me.AddinInfo)

                If _ImageDetails IsNot Nothing Then
                    ' The cached path and the placeholder are prepared before CanDisplayImage is
                    ' tested, so that test can depend on them.
                    _ImageDetails.GetCachedImagePath()
                    _ImageDetails.CreateRemoveImagePlaceHolderAsNeed()
                End If

                If _ImageDetails IsNot Nothing AndAlso _ImageDetails.CanDisplayImage Then
                    Dim _r As New Grid

                    _DataFormImage = New Image
                    With _DataFormImage
                        .Margin = CloneThickness(ControlsMargin)
                        .Source = _ImageDetails.GetImageSource()
                        If _ImageDetails.HasToolTip Then .ToolTip = New ToolTip
                    End With
                    If _ImageDetails.HasToolTip Then
                        With CType(_DataFormImage.ToolTip, ToolTip)
                            .Content = New TextBlock
                        End With
                        With CType(_DataFormImage.ToolTip.Content, TextBlock)
                            .MaxWidth = 150
                            .TextWrapping = TextWrapping.Wrap
                            .Text = Title
                        End With
                    End If


                    Grid.SetColumn(_DataFormImage, 0)
                    Grid.SetRow(_DataFormImage, 0)
                    Grid.SetColumn(_r, 1)
                    _r.Children.Add(_DataFormImage)
                    Accordion1.Children.Add(_r)
                End If
            Catch ex As Exception

            End Try
        End If


        Grid.SetColumn(formGrid, 0)

        ApplyDisplayRules()
    End Sub

    ''' <summary>
    ''' The host decides through ShouldAddExtensionControl whether this property gets a 16-pixel
    ''' indicator in the grid's last column. The indicator starts showing whether the property is
    ''' already mapped, and clicking it opens TriggerMenu through PropertyExtensionControl_PopUp.
    ''' </summary>
    Private Sub AddExtensionControl(ByVal _Grid As Grid, ByVal _rowIndex As Integer, ByVal _ColumnIndex As Integer, ByVal _BoundControl As Control, ByVal _PropertyInfo As PropertyInfoShell, ByVal _SourceObject As Object)

        If ShouldAddExtensionControl(_PropertyInfo, _SourceObject) Then

            Dim _extensionControll As New PropertyExtensionControl

            _extensionControll.PropertyInfo = _PropertyInfo
            _extensionControll.MouseDownAction = AddressOf PropertyExtensionControl_PopUp

            _extensionControll.Margin = CloneThickness(ControlsMargin)
            _extensionControll.Width = 16
            _extensionControll.Height = 16

            _extensionControll.Indicator = IsPropertyInfoShellMappedInPropertyExtenderHandler(_PropertyInfo)

            Grid.SetColumn(_extensionControll, _Grid.ColumnDefinitions.Count - 1)
            Grid.SetRow(_extensionControll, _rowIndex)
            _Grid.Children.Add(_extensionControll)

        End If

    End Sub

    ''' <summary>
    ''' Asks the host through a ByRef flag whether the property already has a mapping. With no
    ''' handler the answer is False.
    ''' </summary>
    Private Function IsPropertyInfoShellMappedInPropertyExtenderHandler(ByVal propertyShell As PropertyInfoShell) As Boolean
        Dim _NowExist As Boolean
        RaiseEvent OnRequestPropertyInfoShellValidateOfExistence(propertyShell, _NowExist)
        Return _NowExist

    End Function

    ''' <summary>
    ''' Same ByRef pattern; the host receives both the shell and its source object. With no handler,
    ''' no indicator is added.
    ''' </summary>
    Private Function ShouldAddExtensionControl(ByVal propertyShell As PropertyInfoShell, ByVal d As Object) As Boolean
        Dim _addExtension As Boolean
        RaiseEvent OnCanShowPropertyExtensionControlRequest(propertyShell, d, _addExtension)
        Return _addExtension
    End Function


    ''' <summary>
    ''' An InputPropertyExtender enumerates child extenders. A top-level call passes Nothing, so
    ''' each item goes straight into TriggerMenu and its children are built by BuildMappingSubMenu.
    ''' Nested calls add the item to mnu and then recurse into its children.
    ''' </summary>
    Public Sub BuildExtensionsMenu(ByVal l As List(Of InputPropertyExtender), ByVal e As PropertyExtensionControl, ByVal mnu As MenuItemExtended)
        For Each t As InputPropertyExtender In l

            Dim _item As New MenuItemExtended
            BuildMappingSubMenu(t, t, _item, e.PropertyInfo)

            If mnu Is Nothing Then
                TriggerMenu.Add(_item)
            Else
                mnu.Add(_item)
                If t.Any Then BuildExtensionsMenu(t, e, _item)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Each opening rebuilds the menu from scratch. The menu and the mapping list are cleared, the
    ''' host fills the list for the shown object and the clicked property, and the menu is built and
    ''' opened against the clicked indicator. OnPropertyExtensionAdd and Remove later use that
    ''' placement target to refresh the indicator.
    ''' </summary>
    Private Sub PropertyExtensionControl_PopUp(ByVal sender As PropertyExtensionControl)
        TriggerMenu.Clear()

        PropertyExtenderMappings.Clear()
        RaiseEvent OnInputPropertyExtenderRequest(PropertyExtenderMappings, _ObjectTag, sender.PropertyInfo)
        BuildExtensionsMenu(PropertyExtenderMappings, sender, Nothing)

        TriggerMenu.StaysOpen = True
        If Not TriggerMenu.PlacementTarget Is sender Then TriggerMenu.PlacementTarget = sender
        TriggerMenu.IsOpen = True
    End Sub


    ''' <summary>
    ''' Each item's enabled state is computed for this property. An extender becomes the item's
    ''' command only when it has a ClickAction, after its Property is set so the command knows which
    ''' property it acts on. Children are built recursively, and t0 is carried down unchanged.
    ''' </summary>
    Private Sub BuildMappingSubMenu(ByVal t0 As InputPropertyExtender, ByVal t As InputPropertyExtender, ByVal menuItem As MenuItemExtended, ByVal prp As PropertyInfoShell)
        menuItem.IsEnabled = t.IsEnabled(prp)
        menuItem.Content = t.Title
        If t.ClickAction IsNot Nothing Then
            t.Property = prp
            menuItem.Command = t
        End If


        For Each childExtender As InputPropertyExtender In t
            Dim childMenuItem = New MenuItemExtended
            BuildMappingSubMenu(t0, childExtender, childMenuItem, prp)
            menuItem.Add(childMenuItem)
        Next
    End Sub
    ''' <summary>
    ''' Shows the form only in OneSelected mode and refreshes the import/export bar, which depends
    ''' on the current object.
    ''' </summary>
    Private Sub HandleDataFormValueChanged()

        Me.Accordion1.Visibility = If(Me.DisplayMode = EnumDisplay.OneSelected, Visibility.Visible, Visibility.Collapsed)

        Select Case DisplayMode
            Case EnumDisplay.MultipleSelected

            Case EnumDisplay.NoneSelected

            Case EnumDisplay.OneSelected
        End Select
        ShowHideImportExportButtons()
    End Sub
    ''' <summary>
    ''' Returns the value stored under the parameter with this name. For a missing name,
    ''' FirstOrDefault yields a default pair whose Value is Nothing. DBNull and any exception also
    ''' give Nothing, so callers can assign the result without a null check.
    ''' </summary>
    Private Function GetNFLData(ByVal c As Dictionary(Of System.Reflection.ParameterInfo, Object), ByVal propertyName As String) As Object
        Try
            Dim t = (From prp In c Where prp.Key.Name = propertyName).FirstOrDefault.Value

            If IsDBNull(t) Then Return Nothing

            Return t
        Catch
            Return Nothing
        End Try

    End Function
    Public Property SelectFirstEnumerationValue As Boolean
    ''' <summary>
    ''' Maps a parameter type to a preloaded control. Enums become ComboBoxes of their names;
    ''' DateTime, Pen, Color, Boolean, numeric types and String get matching controls. Any other
    ''' type returns Nothing, and that parameter gets no row. The ControlIndexReference in Tag names
    ''' the dependency property for BindControl.
    ''' </summary>
    Private Function GetControlForParameter(ByVal prp As System.Reflection.ParameterInfo, ByVal d As Dictionary(Of System.Reflection.ParameterInfo, Object)) As Control

        Dim ComboitemItem As ComboBoxItem = Nothing, _ComboEnumText As String = Nothing
        Dim thiscontrol As Control = Nothing
        Dim PreferedTextBoxWidth As Integer = 150
        Dim cbI As New ControlIndexReference


        Select Case True
            Case prp.ParameterType.IsEnum
                thiscontrol = New ComboBox
                With CType(thiscontrol, ComboBox)
                    .Width = PreferedTextBoxWidth
                End With
                For Each et In GetFilteredEnumTypeNames(prp.ParameterType)
                    ComboitemItem = New ComboBoxItem
                    _ComboEnumText = et
                    ' Only the visible text has underscores replaced; for example, Not_Set is
                    ' shown as "Not Set". Enum.Parse below still uses the original name, so the
                    ' item's Tag is the member's numeric value.
                    If _ComboEnumText <> Nothing Then _ComboEnumText = _ComboEnumText.Replace("_", " ")
                    With ComboitemItem
                        .Content = _ComboEnumText
                        Try
                            ' CInt fails for values outside the Integer range. The item then keeps
                            ' no Tag and cannot be matched by a stored value.
                            .Tag = CInt(System.Enum.Parse(prp.ParameterType, et, True))
                        Catch ex As Exception

                        End Try
                    End With
                    CType(thiscontrol, ComboBox).Items.Add(ComboitemItem)

                Next
                ' The first item is selected before the stored value is applied. A stored value
                ' that matches an item's Tag then replaces this default.
                If SelectFirstEnumerationValue Then
                    Try
                        CType(thiscontrol, ComboBox).SelectedIndex = 0
                    Catch

                    End Try
                End If
                Try
                    Dim _stored As Object = GetNFLData(d, prp.Name)
                    ' The match compares each item's integer Tag with CInt of the stored value. No
                    ' match sets SelectedItem to Nothing and clears the selection.
                    If _stored IsNot Nothing Then CType(thiscontrol, ComboBox).SelectedItem = CType(thiscontrol, ComboBox).Items.Cast(Of ComboBoxItem).FirstOrDefault(Function(i) Object.Equals(i.Tag, CInt(_stored)))
                Catch

                End Try
                ComboitemItem = Nothing

                cbI.DependacyName = System.Windows.Controls.Primitives.Selector.SelectedIndexProperty

                cbI.Convertor = New EnumerationComboxSelectedIndexConvertor(prp.ParameterType)
            Case Else

                Select Case prp.ParameterType.Name
                    Case "DateTime"
                        thiscontrol = New DatePicker
                        cbI.DependacyName = DatePicker.SelectedDateProperty
                    Case "Pen"
                        thiscontrol = New PenLineControl
                        With CType(thiscontrol, PenLineControl)
                            .Width = 150
                        End With
                        cbI.DependacyName = PenLineControl.PenProperty
                    Case "Color"
                        thiscontrol = New Xceed.Wpf.Toolkit.ColorPicker
                        With CType(thiscontrol, Xceed.Wpf.Toolkit.ColorPicker)
                            .Width = 58
                            Try
                                .SelectedColor = GetNFLData(d, prp.Name)
                            Catch

                            End Try
                        End With
                        cbI.DependacyName = Xceed.Wpf.Toolkit.ColorPicker.SelectedColorProperty
                    Case "Boolean"
                        thiscontrol = New CheckBox
                        With CType(thiscontrol, CheckBox)
                            Try
                                .IsChecked = GetNFLData(d, prp.Name)
                                ' ClickMode.Press toggles the box on mouse-down instead of on
                                ' release.
                                .ClickMode = ClickMode.Press
                            Catch
                            End Try
                        End With
                        cbI.DependacyName = System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty
                    Case "Single", "Double", "Integer", "Int16", "Int32", "Int64", "Long", "Decimal"
                        thiscontrol = New TextBox
                        With CType(thiscontrol, TextBox)
                            .Width = PreferedTextBoxWidth
                            Try
                                .Text = GetNFLData(d, prp.Name)
                            Catch ex As Exception

                            End Try
                        End With
                        cbI.DependacyName = TextBox.TextProperty
                    Case "String"
                        thiscontrol = New TextBox
                        cbI.DependacyName = TextBox.TextProperty
                        With CType(thiscontrol, TextBox)
                            .Width = PreferedTextBoxWidth
                            Try
                                .Text = GetNFLData(d, prp.Name)
                            Catch
                            End Try
                        End With
                    Case Else
                        Return Nothing
                End Select
        End Select

        ' A parameter named Account_List gets an AccountSelector instead, whatever its type,
        ' provided that type passed the mapping above. It is preselected from the stored value,
        ' and cbI keeps the dependency property chosen earlier.
        If prp.Name = "Account_List" Then
            thiscontrol = New AccountSelector(True, False)
            With CType(thiscontrol, AccountSelector)
                .Width = PreferedTextBoxWidth
                Try
                    .SelectByNearestAccountID(CType(GetNFLData(d, prp.Name), String))
                Catch

                End Try
            End With
        End If

        ' The Name carries the parameter name. Change handlers report it as the changed member,
        ' and ControlName uses it as the binding path.
        thiscontrol.Name = prp.Name

        If cbI IsNot Nothing And thiscontrol IsNot Nothing Then
            cbI.ControlName = thiscontrol.Name
            thiscontrol.Tag = cbI

        End If
        Return thiscontrol
    End Function

    ''' <summary>
    ''' EnumBarInterval names come from the primary provider, which can offer a narrowed list. Every
    ''' other enum lists all the names from Enum.GetNames.
    ''' </summary>
    Friend Shared Function GetFilteredEnumTypeNames(ByVal e As System.Type) As String()
        If e Is GetType(HistQuoteDataBaseRequest.EnumBarInterval) Then
            Return MasterHolder.GetMaster.PrimaryProvider.GetFilteredEnumTypeNames(e)
        End If

        Return System.Enum.GetNames(e)
    End Function

    ''' <summary>
    ''' In Report style, every property becomes a Label and the method returns early, skipping the
    ''' configuration, read-only and hide steps. Otherwise the first matching case wins: plain enum,
    ''' account list, FormCustomControl, custom list from the source object, then mapping by type
    ''' name. A Nothing result means the property gets no row.
    ''' </summary>
    Private Function GetControlForProperty(ByVal propertyShell As PropertyInfoShell, ByVal d As Object) As Control
        Dim ComboitemItem As ComboBoxItem = Nothing
        Dim thiscontrol As Control = Nothing
        Dim PreferedTextBoxWidth As Integer = 150
        Dim cbI As New ControlIndexReference

        If DisplayStyle = EnumDisplayStyle.Report Then

            thiscontrol = New Label
            With CType(thiscontrol, Label)
                .Width = PreferedTextBoxWidth
                If Attribute.IsDefined(propertyShell, GetType(DisplayFormatAttribute), False) Then
                    .ContentStringFormat = CType(Attribute.GetCustomAttribute(propertyShell, GetType(DisplayFormatAttribute), False), DisplayFormatAttribute).DataFormatString
                End If
            End With
            cbI.DependacyName = ContentControl.ContentProperty

            cbI.ControlName = propertyShell.Name

            thiscontrol.Tag = cbI
            Return thiscontrol

        Else
            ' An enum marked GeneratesCustomListOnDataForm skips this case. If its source does not
            ' implement ICreateCustomDataFormList, it also misses the custom-list case and reaches
            ' the type-name Select, which returns Nothing for an enum.
            If propertyShell.PropertyType.IsEnum AndAlso Not Attribute.IsDefined(propertyShell, GetType(GeneratesCustomListOnDataFormAttribute), True) Then


                thiscontrol = New ComboBox
                With CType(thiscontrol, ComboBox)
                    .Width = PreferedTextBoxWidth
                End With
                For Each et In GetFilteredEnumTypeNames(propertyShell.PropertyType)
                    ComboitemItem = New ComboBoxItem
                    With ComboitemItem
                        ' Unlike the parameter path, the raw enum name is shown with its
                        ' underscores intact.
                        .Content = et
                        Try
                            ' The boxed enum value is unboxed to Integer. If that fails, the item
                            ' has no Tag.
                            .Tag = DirectCast([Enum].Parse(propertyShell.PropertyType, et, True), Integer)
                        Catch
                        End Try
                    End With
                    CType(thiscontrol, ComboBox).Items.Add(ComboitemItem)

                Next
                cbI.DependacyName = System.Windows.Controls.Primitives.Selector.SelectedIndexProperty
                cbI.Convertor = New EnumerationComboxSelectedIndexConvertor(propertyShell.PropertyType)
            ElseIf Attribute.IsDefined(propertyShell, GetType(DisplayAsAccountList), True) Then
                thiscontrol = New ComboBox
                CType(thiscontrol, ComboBox).Width = PreferedTextBoxWidth
                ' Each account is shown by DisplayName when it is an Account, otherwise by
                ' accountID. The Tag is always the accountID, which
                ' CustomListFromStringComboxSelectedIndexConvertor uses to map between selection
                ' and string.
                Dim _al As List(Of AccountBase) = MasterHolder.GetMaster.Applications.Account.GetCombinedAccountsListPerLicenseAndAvailability()
                For Each et In _al
                    ComboitemItem = New ComboBoxItem
                    With ComboitemItem
                        .Content = If(TypeOf et Is Account, CType(et, Account).DisplayName, et.accountID)
                        Try
                            .Tag = et.accountID
                        Catch
                        End Try
                    End With
                    CType(thiscontrol, ComboBox).Items.Add(ComboitemItem)
                Next
                cbI.DependacyName = System.Windows.Controls.Primitives.Selector.SelectedIndexProperty
                cbI.Convertor = New CustomListFromStringComboxSelectedIndexConvertor



            ElseIf Attribute.IsDefined(propertyShell, GetType(FormCustomControlAttribute), True) Then
                ' The attribute chooses the control. An enum value not handled here leaves
                ' thiscontrol Nothing, and the property then gets no row.
                Select Case CType(Attribute.GetCustomAttribute(propertyShell, GetType(FormCustomControlAttribute), True), FormCustomControlAttribute).CustomControl
                    Case FormCustomControlAttribute.EnumCustomControl.DecimalUpDown
                        thiscontrol = New Xceed.Wpf.Toolkit.DecimalUpDown
                        cbI.DependacyName = Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of Decimal?).ValueProperty
                    Case FormCustomControlAttribute.EnumCustomControl.HiddenString
                        thiscontrol = New TextBox
                        ' Hidden, not Collapsed, so the bound box still occupies its space in the
                        ' row.
                        thiscontrol.Visibility = Visibility.Hidden
                        cbI.DependacyName = TextBox.TextProperty
                    Case FormCustomControlAttribute.EnumCustomControl.String
                        thiscontrol = New TextBox
                        cbI.DependacyName = TextBox.TextProperty
                    Case FormCustomControlAttribute.EnumCustomControl.Calendar
                        thiscontrol = New Calendar
                        cbI.DependacyName = Calendar.SelectedDateProperty
                    Case FormCustomControlAttribute.EnumCustomControl.LongString
                        thiscontrol = New TextBox
                        With CType(thiscontrol, TextBox)
                            .Width = PreferedTextBoxWidth * 2
                            .Height = 500
                            .TextWrapping = TextWrapping.Wrap
                            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                            ' In WPF, a MaxLength of 0 means no length limit.
                            .MaxLength = 0
                            .AcceptsReturn = True
                            .AcceptsTab = True
                        End With
                        cbI.DependacyName = TextBox.TextProperty
                    Case FormCustomControlAttribute.EnumCustomControl.LongStringFixed
                        thiscontrol = New TextBox
                        With CType(thiscontrol, TextBox)
                            .Width = PreferedTextBoxWidth * 2
                        End With
                        cbI.DependacyName = TextBox.TextProperty
                    Case FormCustomControlAttribute.EnumCustomControl.ScriptCode
                        thiscontrol = New ScriptCodeView
                        With CType(thiscontrol, ScriptCodeView)
                            .Width = 500
                            .Height = 200
                        End With
                        cbI.DependacyName = ScriptCodeView.ScriptTextProperty
                    Case FormCustomControlAttribute.EnumCustomControl.ValueBenchmark
                        thiscontrol = New ValueBenchmarkControl
                        cbI.DependacyName = ValueBenchmarkControl.ValueBenchmarkProperty
                    Case FormCustomControlAttribute.EnumCustomControl.Bool
                        thiscontrol = New CheckBox
                        cbI.DependacyName = System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty
                End Select

                ' Controls that save their own state restore it from another property, named by
                ' the attribute. That value is either a BaseAbstract saved to XML or an XML string
                ' whose first node is loaded. Any failure leaves the control at its defaults.
                ' OnSaveCustomControlSettingRequestHandler writes the state back.
                If TypeOf thiscontrol Is ISaveLoadCustomControlSettingResponse Then
                    Try
                        Dim _CtrlAtt = CType(Attribute.GetCustomAttribute(propertyShell, GetType(FormCustomControlAttribute), True), FormCustomControlAttribute)
                        Dim statePropertyName As String = _CtrlAtt.GetPropertyNameForControlStateManagement(propertyShell)
                        If statePropertyName <> Nothing Then
                            Dim savedState As Object
                            If TypeOf d Is IGetValueByName Then
                                savedState = CType(d, IGetValueByName).GetValueByName(statePropertyName)

                            Else
                                savedState = SuperSubBaseAbstract.GetValueByName(d, statePropertyName)
                            End If

                            Dim xe As XElement = Nothing
                            If TypeOf savedState Is BaseAbstract Then
                                xe = CType(savedState, BaseAbstract).Save
                            Else
                                If Not savedState = Nothing Then
                                    xe = XDocument.Load(New System.IO.StringReader(savedState))?.FirstNode
                                End If


                            End If
                            If xe IsNot Nothing AndAlso Not savedState = Nothing Then
                                CType(thiscontrol, ISaveLoadCustomControlSettingResponse).LoadCustomControlSetting(xe)
                            End If
                        End If

                    Catch

                    End Try
                End If
            ElseIf Attribute.IsDefined(propertyShell, GetType(GeneratesCustomListOnDataFormAttribute), True) AndAlso TypeOf propertyShell.SourceObject Is ICreateCustomDataFormList Then
                thiscontrol = New ComboBox
                With CType(thiscontrol, ComboBox)
                    .Width = PreferedTextBoxWidth
                End With
                Dim customList As New List(Of KeyValuePair(Of String, String))
                Try
                    ' Each pair's Key becomes the item's Tag and its Value the visible text. An
                    ' exception leaves the empty list, and a Nothing result adds no items.
                    customList = CType(propertyShell.SourceObject, ICreateCustomDataFormList).GetCustomDataFormList(propertyShell.Name)
                Catch
                End Try
                Dim IsTypeEnumerator As Boolean = propertyShell.PropertyType.IsEnum
                If customList IsNot Nothing Then
                    customList.ForEach(Sub(et)
                                   ComboitemItem = New ComboBoxItem
                                   With ComboitemItem
                                       .Content = et.Value
                                       .Tag = et.Key
                                   End With
                                   CType(thiscontrol, ComboBox).Items.Add(ComboitemItem)
                               End Sub)

                End If
                cbI.DependacyName = System.Windows.Controls.Primitives.Selector.SelectedIndexProperty

                ' Enum-typed properties still convert selection to enum values; all other types
                ' use the string key stored in each item's Tag.
                If IsTypeEnumerator Then
                    cbI.Convertor = New EnumerationComboxSelectedIndexConvertor(propertyShell.PropertyType)
                Else
                    cbI.Convertor = New CustomListFromStringComboxSelectedIndexConvertor
                End If
            Else
                Select Case propertyShell.PropertyType.Name
                    ' Width, MinWidth and MaxWidth are all set to the same value so the pen editor
                    ' cannot resize with its content. The ColorPicker below is fixed the same way
                    ' at 58 pixels.
                    Case "Pen"
                        thiscontrol = New PenLineControl
                        With CType(thiscontrol, PenLineControl)
                            .Width = PreferedTextBoxWidth
                            .MaxWidth = .Width
                            .MinWidth = .Width
                        End With
                        cbI.DependacyName = PenLineControl.PenProperty
                    Case "DateTime"
                        thiscontrol = New DatePicker

                        cbI.DependacyName = DatePicker.SelectedDateProperty
                    Case "Color"
                        thiscontrol = New Xceed.Wpf.Toolkit.ColorPicker
                        With CType(thiscontrol, Xceed.Wpf.Toolkit.ColorPicker)
                            .Width = 58
                            .MaxWidth = 58
                            .MinWidth = 58
                        End With
                        cbI.DependacyName = Xceed.Wpf.Toolkit.ColorPicker.SelectedColorProperty
                    Case "Boolean"
                        thiscontrol = New CheckBox
                        cbI.DependacyName = System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty
                    Case "Single", "Double", "Integer", "Int16", "Int32", "Int64", "Long", "Decimal"
                        thiscontrol = New TextBox
                        With CType(thiscontrol, TextBox)
                            .Width = PreferedTextBoxWidth
                        End With
                        cbI.DependacyName = TextBox.TextProperty
                    Case "String"
                        thiscontrol = New TextBox
                        cbI.DependacyName = TextBox.TextProperty
                        thiscontrol.Width = PreferedTextBoxWidth

                    ' Types without a mapping return Nothing, so the property gets no row even if
                    ' it passed filtering.
                    Case Else
                        Return Nothing
                End Select
            End If
            If thiscontrol IsNot Nothing Then thiscontrol.Name = propertyShell.Name

            If cbI IsNot Nothing And thiscontrol IsNot Nothing Then
                cbI.ControlName = thiscontrol.Name
                thiscontrol.Tag = cbI
            End If
            ' The source object may alter the control after its Name and Tag are set but before
            ' the read-only and hide attributes apply, so those attributes win over its changes.
            If TypeOf propertyShell.SourceObject Is IConfigureDataFormCustomControl Then CType(propertyShell.SourceObject, IConfigureDataFormCustomControl).ConfigureDataFormCustomControl(propertyShell, thiscontrol)
            ' Read-only properties keep their binding but are disabled. FormHideInputControl hides
            ' only the input; its row, title and help icon remain.
            If TypeOf thiscontrol Is Control AndAlso Attribute.IsDefined(propertyShell, GetType(FormDisplayReadonly), True) Then thiscontrol.IsEnabled = False
            If TypeOf thiscontrol Is Control AndAlso Attribute.IsDefined(propertyShell, GetType(FormHideInputControl), True) Then thiscontrol.Visibility = Visibility.Hidden

            Return thiscontrol
        End If

    End Function
    ''' <summary>
    ''' Unbinds every control in every accordion grid but leaves the elements in place. ClearForm
    ''' removes them later.
    ''' </summary>
    Private Sub ClearAccordionContent()
        Accordion1.Children.Cast(Of FrameworkElement).ToList.ForEach(Sub(fe) ClearGridContent(CType(fe, Grid)))
    End Sub
    ''' <summary>
    ''' Unbinds each child, then disposes every CustomBindingPivot. The pivot list is shared by the
    ''' whole form, so clearing any grid empties it.
    ''' </summary>
    Private Sub ClearGridContent(ByVal g As Grid)
        g.Children.Cast(Of FrameworkElement).ToList.ForEach(Sub(fe)
                                                                If TypeOf fe Is FrameworkElement Then ClearFrameworkElement(fe)
                                                            End Sub)
        ClearCustomBindingPivotList()
    End Sub
    Private Sub ClearControls(ByVal BoundCollection As Object)
        Accordion1.Children.Cast(Of FrameworkElement).ToList.ForEach(
            Sub(ai As System.Windows.Controls.AccordionItem)
                If TypeOf ai.Content Is Grid Then
                    Dim controls = CType(ai.Content, Grid).Children.Cast(Of FrameworkElement).Where(Function(c) If(TypeOf c Is Control, CType(c, Control).Tag IsNot Nothing, False)).ToList
                    controls.ForEach(Sub(ii As Control) BindControl(ii, BoundCollection, ii.Tag, False))
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Reverses BindControl for one element. It removes the object's own control handlers (matched
    ''' by element Name against the shells), then the pivots and the type-specific handlers. Finally
    ''' it clears the bound dependency property and drops the Tag.
    ''' </summary>
    Private Sub ClearFrameworkElement(ByVal fe As FrameworkElement)
        Try
            ' The lookup needs PropertyInfoShellCollection, which is why callers unbind before
            ' disposing the shells.
            If _ObjectTag IsNot Nothing AndAlso TypeOf _ObjectTag Is IHandleDataFormControlEvents AndAlso PropertyInfoShellCollection.Any AndAlso fe.Name <> Nothing Then
                Dim _shell As PropertyInfoShell = PropertyInfoShellCollection.FirstOrDefault(Function(pp) pp.Name = fe.Name)
                Try
                    If _shell IsNot Nothing AndAlso _shell.SourceObject IsNot Nothing AndAlso Attribute.IsDefined(_shell, GetType(EmitDataFormControlEventsAttribute), True) Then CType(_shell.SourceObject, IHandleDataFormControlEvents).RemoveDataFormEventHandler(fe)
                Catch ex As Exception
                End Try
            End If
        Catch
        End Try

        If _NeedTocheckAllBaseAbstractRequestMultiSelected Then RemoveCustomBindingPivots(fe)

        If TypeOf fe Is TextBox Then
            AddRemoveTextHandlers(fe, False)
        ElseIf TypeOf fe Is ScriptCodeView Then
            AddRemoveScriptCodeViewHandlers(fe, False)
        ElseIf TypeOf fe Is ValueBenchmarkControl Then
            AddRemoveValueBenchmarkControlHandlers(fe, False)
        ElseIf TypeOf fe Is Calendar Then
            AddRemoveCalendarHandlers(fe, False)
        ElseIf TypeOf fe Is ComboBox Then
            AddRemoveComboboxHandlers(fe, False)
            Try
                AddRemoveComboboxHandlersForRedraw(fe, False)
            Catch ex As Exception
            End Try
            Try
                AddRemoveComboboxHandlersForFormLevelImageRedraw(fe, False)
            Catch ex As Exception
            End Try
        ElseIf TypeOf fe Is CheckBox Then
            AddRemoveCheckBoxHandlers(fe, False)
        ElseIf TypeOf fe Is Xceed.Wpf.Toolkit.ColorPicker Then
            AddRemoveColorPickerHandlers(fe, False)
        ElseIf TypeOf fe Is PenLineControl Then
            AddRemovePenHandlers(fe, False)
        ElseIf TypeOf fe Is AccountSelector Then
            AddRemoveAccountSelector(fe, False)
        ElseIf TypeOf fe Is DatePicker Then
            AddRemoveDatePickerHandlers(CType(fe, DatePicker), False)
        ElseIf TypeOf fe Is Xceed.Wpf.Toolkit.DecimalUpDown Then
            ' This calls the DecimalUpDown overload of AddRemoveDatePickerHandlers, which detaches
            ' ValueChanged rather than SelectedDateChanged.
            AddRemoveDatePickerHandlers(CType(fe, Xceed.Wpf.Toolkit.DecimalUpDown), False)
        ElseIf TypeOf fe Is FormSeparator Then
            AddRemoveFormSeparatorHandlers(fe, False)
        ElseIf TypeOf fe Is OptimizationHelper Then
            ' Raises OnUnBindCustomControl so the host can release this element.
            UnBindCustomControl(fe)
        ElseIf TypeOf fe Is Button AndAlso fe.Name.StartsWith("ActionButton_") Then
            AddRemoveTextButtonHandlers(fe, False)
            Return
        End If

        If TypeOf fe Is ISaveLoadCustomControlSettingResponse Then AddRemoveMsgHandlerForSaveLoadCustomControlSettingResponse(fe, False)

        If fe.Tag IsNot Nothing Then
            If TypeOf fe.Tag Is ControlIndexReference Then
                Dim _ref As ControlIndexReference = fe.Tag
                If _ref IsNot Nothing Then
                    ' ClearValue removes the binding and any local value on that dependency
                    ' property. The Tag is then dropped so a later clearing pass skips this
                    ' element.
                    fe.ClearValue(_ref.DependacyName)
                    _ref = Nothing
                End If
                fe.Tag = Nothing
            End If
        End If
    End Sub


#Region " Value Change Event Handler "

    ''' <summary>
    ''' Overload without a shell: no alternate source, no DisplayFormat, and no redraw-trigger
    ''' handlers.
    ''' </summary>
    Friend Sub BindControl(ByVal c As FrameworkElement, ByVal BindingSource As Object, ByVal dph As ControlIndexReference, ByVal IgnoreBinding As Boolean)
        BindControl(c, BindingSource, dph, IgnoreBinding, Nothing)
    End Sub

    ''' <summary>
    ''' The binding path is dph.ControlName, which is the member's name, and ConverterParameter is
    ''' the control itself. IgnoreBinding suppresses only the Binding; change handlers are always
    ''' attached, so unbound controls still report edits.
    ''' </summary>
    Friend Sub BindControl(ByVal c As FrameworkElement, ByVal BindingSource As Object, ByVal dph As ControlIndexReference, ByVal IgnoreBinding As Boolean, ByVal p As PropertyInfoShell)
        If dph IsNot Nothing Then
            Dim b As New Binding(dph.ControlName)
            If Not IgnoreBinding Then
                b.ConverterParameter = c
                ' The source object may redirect this property's binding to another object.
                ' Speciality pivots below are then created against that redirected source.
                If TypeOf BindingSource Is IDataFormAlternateDataBindingSource AndAlso p IsNot Nothing Then
                    BindingSource = CType(BindingSource, IDataFormAlternateDataBindingSource).GetAlternateDataBindingSource(p)
                End If

                If _NeedTocheckAllBaseAbstractRequestMultiSelected Then CreateSpecialtyBindingItem(c, BindingSource, p, dph)
                b.Source = BindingSource
                b.Mode = BindingMode.TwoWay
                b.Converter = dph.Convertor
                If p IsNot Nothing AndAlso Attribute.IsDefined(p, GetType(DisplayFormatAttribute), True) Then
                    b.StringFormat = CType(System.Reflection.CustomAttributeExtensions.GetCustomAttribute(p, GetType(DisplayFormatAttribute)), DisplayFormatAttribute).DataFormatString
                End If
                ' A failed SetBinding is discarded. The control's handlers are still attached, so
                ' the row keeps reporting edits.
                Try
                    c.SetBinding(dph.DependacyName, b)
                Catch ex As Exception

                End Try

            End If
            If TypeOf c Is TextBox Then AddRemoveTextHandlers(c, True)
            If TypeOf c Is ComboBox Then
                AddRemoveComboboxHandlers(c, True)
                ' Redraw triggers add a second SelectionChanged handler. On change, the value is
                ' reported first and then the whole form or its image is rebuilt.
                If p IsNot Nothing AndAlso Attribute.IsDefined(p, GetType(FormDisplayReDrawTrigger), True) Then AddRemoveComboboxHandlersForRedraw(c, True)
                If p IsNot Nothing AndAlso Attribute.IsDefined(p, GetType(FormDisplayReDrawFormLevelImageTrigger), True) Then AddRemoveComboboxHandlersForFormLevelImageRedraw(c, True)
            End If
            If TypeOf c Is ValueBenchmarkControl Then AddRemoveValueBenchmarkControlHandlers(c, True)
            If TypeOf c Is ScriptCodeView Then AddRemoveScriptCodeViewHandlers(c, True)
            If TypeOf c Is CheckBox Then AddRemoveCheckBoxHandlers(c, True)
            If TypeOf c Is Xceed.Wpf.Toolkit.ColorPicker Then AddRemoveColorPickerHandlers(c, True)
            If TypeOf c Is PenLineControl Then AddRemovePenHandlers(c, True)
            If TypeOf c Is AccountSelector Then AddRemoveAccountSelector(c, True)
            If TypeOf c Is DatePicker Then AddRemoveDatePickerHandlers(CType(c, DatePicker), True)
            If TypeOf c Is Xceed.Wpf.Toolkit.DecimalUpDown Then AddRemoveDatePickerHandlers(CType(c, Xceed.Wpf.Toolkit.DecimalUpDown), True)
            If TypeOf BindingSource Is IHandleDataFormControlEvents AndAlso Attribute.IsDefined(p, GetType(EmitDataFormControlEventsAttribute), True) Then
                Try
                    CType(BindingSource, IHandleDataFormControlEvents).AddDataFormEventHandler(c)

                Catch
                End Try
            End If

            If TypeOf c Is ISaveLoadCustomControlSettingResponse Then AddRemoveMsgHandlerForSaveLoadCustomControlSettingResponse(c, True)

        End If


    End Sub

    Private Sub AddRemoveMsgHandlerForSaveLoadCustomControlSettingResponse(ByVal c As ISaveLoadCustomControlSettingResponse, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.OnSaveCustomControlSettingRequest, AddressOf OnSaveCustomControlSettingRequestHandler
        Else
            RemoveHandler c.OnSaveCustomControlSettingRequest, AddressOf OnSaveCustomControlSettingRequestHandler
        End If
    End Sub

    ''' <summary>
    ''' The sender's name is the property name. The attribute on that property names the state
    ''' property, which receives the XML as a string, but only when the shown object is a
    ''' SuperBaseAbstract.
    ''' </summary>
    Private Sub OnSaveCustomControlSettingRequestHandler(ByVal Setting As XElement, ByVal sender As Object)
        If Setting Is Nothing OrElse sender Is Nothing Then Return

        Dim _Info As System.Reflection.PropertyInfo = SuperSubBaseAbstract.GetPropertyInfo(_ObjectTag, CStr(sender.name))
        If _Info IsNot Nothing Then
            Dim _PropertyName As String = CType(Attribute.GetCustomAttribute(_Info, GetType(FormCustomControlAttribute), True), FormCustomControlAttribute).PropertyNameForControlStateManagement
            If _PropertyName <> Nothing AndAlso TypeOf _ObjectTag Is SuperBaseAbstract Then
                CType(_ObjectTag, SuperBaseAbstract).SetPropertyByName(_ObjectTag, _PropertyName, Setting.ToString())
            End If
        End If
    End Sub

    Public Sub AddRemoveComboboxHandlersForRedraw(ByVal c As ComboBox, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectionChanged, AddressOf SelectionChangedForRedraw
        Else
            RemoveHandler c.SelectionChanged, AddressOf SelectionChangedForRedraw
        End If
    End Sub

    Public Sub AddRemoveComboboxHandlersForFormLevelImageRedraw(ByVal c As ComboBox, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectionChanged, AddressOf SelectionChangedForLevelImageRedraw
        Else
            RemoveHandler c.SelectionChanged, AddressOf SelectionChangedForLevelImageRedraw
        End If
    End Sub

    Public Sub AddRemoveCalendarHandlers(ByVal c As Calendar, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectedDatesChanged, AddressOf SelectedDatesChanged
        Else
            RemoveHandler c.SelectedDatesChanged, AddressOf SelectedDatesChanged
        End If
    End Sub
    ''' <summary>
    ''' After subscribing, the current source value is pushed into the control (UpdateTarget), and
    ''' the control refreshes from its dependency property. Both steps fail quietly when the control
    ''' is unbound.
    ''' </summary>
    Public Sub AddRemoveValueBenchmarkControlHandlers(ByVal c As ValueBenchmarkControl, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.ValueBenchmarkChanged, AddressOf ValueBenchmarkChanged
            Try
                CType(c, FrameworkElement)?.GetBindingExpression(ValueBenchmarkControl.ValueBenchmarkProperty).UpdateTarget()


            Catch

            End Try
            Try
                c?.UpdateFromDependancy()


            Catch

            End Try
        Else
            RemoveHandler c.ValueBenchmarkChanged, AddressOf ValueBenchmarkChanged
        End If
    End Sub

    ''' <summary>
    ''' The control does not commit through its binding on its own, so the value is pushed to the
    ''' source here before change notification.
    ''' </summary>
    Private Sub ValueBenchmarkChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            CType(sender, ValueBenchmarkControl).GetBindingExpression(ValueBenchmarkControl.ValueBenchmarkProperty).UpdateSource()
        Catch ex As Exception

        End Try

        HandleDataFormValueChanged(sender, CType(sender, ValueBenchmarkControl).ValueBenchmark)
    End Sub

    ''' <summary>
    ''' A ScriptCodeView commits on losing focus. A script updated by the file watcher rebuilds the
    ''' whole form, and the before-change event lets the object prepare.
    ''' </summary>
    Public Sub AddRemoveScriptCodeViewHandlers(ByVal c As ScriptCodeView, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.ScriptingCodeTextBoxLostFocus, AddressOf ScriptCodeViewOnTextChanged
            AddHandler c.OnBeforeScriptChangeFromUpdate, AddressOf OnBeforeScriptChangeFromUpdate
            AddHandler c.OnScriptUpdatedFromFileWatch, AddressOf ReDrawForm
            Try
                c?.GetBindingExpression(ScriptCodeView.ScriptTextProperty).UpdateTarget()
            Catch

            End Try
            Try
                c?.UpdateScriptFromDependancy()


            Catch

            End Try

        Else
            RemoveHandler c.ScriptingCodeTextBoxLostFocus, AddressOf ScriptCodeViewOnTextChanged
            RemoveHandler c.OnScriptUpdatedFromFileWatch, AddressOf ReDrawForm
            RemoveHandler c.OnBeforeScriptChangeFromUpdate, AddressOf OnBeforeScriptChangeFromUpdate
        End If
    End Sub

    Private Sub OnBeforeScriptChangeFromUpdate(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf _ObjectTag Is IHandleOnBeforeReportDataChanged Then CType(_ObjectTag, IHandleOnBeforeReportDataChanged).OnBeforeReportDataChanged()
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Commits the script text to the source, then reports the change with the text as the new
    ''' value.
    ''' </summary>
    Private Sub ScriptCodeViewOnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            CType(sender, ScriptCodeView).GetBindingExpression(ScriptCodeView.ScriptTextProperty).UpdateSource()
        Catch

        End Try

        HandleDataFormValueChanged(sender, CType(sender, ScriptCodeView).ScriptText)

    End Sub

    Public Sub AddRemoveComboboxHandlers(ByVal c As ComboBox, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectionChanged, AddressOf SelectionChanged
        Else
            RemoveHandler c.SelectionChanged, AddressOf SelectionChanged
        End If
    End Sub
    Public Sub AddRemovePenHandlers(ByVal c As PenLineControl, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.PenChanged, AddressOf PenChanged
        Else
            RemoveHandler c.PenChanged, AddressOf PenChanged
        End If
    End Sub
    Public Sub AddRemoveAccountSelector(ByVal c As AccountSelector, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectionChanged, AddressOf AccountSelectorSelectionChanged
        Else
            RemoveHandler c.SelectionChanged, AddressOf AccountSelectorSelectionChanged
        End If
    End Sub
    Public Sub AddRemoveColorPickerHandlers(ByVal c As Xceed.Wpf.Toolkit.ColorPicker, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectedColorChanged, AddressOf SelectedColorChanged
        Else
            RemoveHandler c.SelectedColorChanged, AddressOf SelectedColorChanged
        End If
    End Sub

    Private Sub AddRemoveDatePickerHandlers(ByVal c As DatePicker, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.SelectedDateChanged, AddressOf SelectedDateChanged
        Else
            RemoveHandler c.SelectedDateChanged, AddressOf SelectedDateChanged

        End If
    End Sub

    Private Sub AddRemoveDatePickerHandlers(ByVal c As Xceed.Wpf.Toolkit.DecimalUpDown, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.ValueChanged, AddressOf ValueChanged
        Else
            RemoveHandler c.ValueChanged, AddressOf ValueChanged

        End If
    End Sub

    Private Sub AddRemoveTextButtonHandlers(ByVal c As Button, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.Click, AddressOf ProcessActionButton
        Else
            RemoveHandler c.Click, AddressOf ProcessActionButton

        End If
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked go to one handler. A change into the indeterminate state raises
    ''' neither event and is not reported.
    ''' </summary>
    Public Sub AddRemoveCheckBoxHandlers(ByVal c As CheckBox, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.Checked, AddressOf CheckedChanged
            AddHandler c.Unchecked, AddressOf CheckedChanged
        Else
            RemoveHandler c.Checked, AddressOf CheckedChanged
            RemoveHandler c.Unchecked, AddressOf CheckedChanged
        End If
    End Sub

    ''' <summary>
    ''' Edits are committed and reported when focus leaves the box, not on each keystroke.
    ''' </summary>
    Public Sub AddRemoveTextHandlers(ByVal c As TextBox, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.LostFocus, AddressOf TextBoxOnTextChanged
        Else
            RemoveHandler c.LostFocus, AddressOf TextBoxOnTextChanged
        End If
    End Sub


#End Region
    ''' <summary>
    ''' The host handles this by adding CustomBindingPivot objects to the supplied list, which this
    ''' control then refreshes and disposes.
    ''' </summary>
    Friend Event OnSetSpecialityBindingSource(ByVal c As FrameworkElement, ByVal ParentObject As Object, ByVal p As PropertyInfoShell, ByVal _ControlIndexRef As ControlIndexReference, ByVal lst As List(Of CustomBindingPivot))

    ''' <summary>
    ''' Pivots are requested only for properties the host reports as already mapped.
    ''' </summary>
    Private Sub CreateSpecialtyBindingItem(ByVal c As FrameworkElement, ByVal BindingSource As Object, ByVal p As PropertyInfoShell, ByVal _ControlIndexRef As ControlIndexReference)
        If IsPropertyInfoShellMappedInPropertyExtenderHandler(p) Then
            RaiseEvent OnSetSpecialityBindingSource(c, BindingSource, p, _ControlIndexRef, __CustomBindingPivotList)
        End If
    End Sub

    ''' <summary>
    ''' Each pivot is disposed and the list emptied. An exception stops the pass silently and leaves
    ''' the list uncleared.
    ''' </summary>
    Private Sub ClearCustomBindingPivotList()
        Try
            __CustomBindingPivotList.ForEach(Sub(p)
                                                 p.Dispose()

                                             End Sub)
            __CustomBindingPivotList.Clear()
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Removes from the list the pivots whose reference GUID matches the control's ItemGUID. The
    ''' removed pivots are not disposed by this method.
    ''' </summary>
    Private Sub RemoveCustomBindingPivots(ByVal fe As FrameworkElement)
        Try
            If fe.Tag IsNot Nothing AndAlso TypeOf fe.Tag Is ControlIndexReference Then
                Dim _ref As ControlIndexReference = CType(fe.Tag, ControlIndexReference)
                __CustomBindingPivotList.RemoveAll(Function(p) CommonShared.StringEquals(p.DependencyPropertyReferenceGUID, _ref.ItemGUID))
                _ref = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Resets the processed-property state around a full ProcessObject, then refreshes visibility
    ''' for the resulting mode.
    ''' </summary>
    Friend Sub BindCollection(ByVal c As Object)
        _prc_Obj_old = Nothing
        _prc_Prop_old = Nothing
        _processedProperties.Clear()
        ProcessObject(c)
        _prc_Obj_old = Nothing
        _prc_Prop_old = Nothing
        HandleDataFormValueChanged()
    End Sub
#Region " IDisposable implementation "
    Private disposedValue As Boolean        ' To detect redundant calls
    ''' <summary>
    ''' Runs its body once, guarded by disposedValue. It releases CustomForm (disposing it when
    ''' possible) and drops the object and menu references.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _ObjectTag = Nothing
                If CustomForm IsNot Nothing Then
                    If TypeOf CustomForm Is IDisposable Then CType(CustomForm, IDisposable).Dispose()
                    CustomForm = Nothing
                End If

                TriggerMenu = Nothing

            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Clears pivots, triggers, menu and grids while the shells still exist, because unbinding
    ''' looks shells up by name, and only then disposes the shells. Handlers are detached before
    ''' Dispose(True) sets _ObjectTag to Nothing, since the detach helpers read that field.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ClearCustomBindingPivotList()
        DisplayTriggers?.Clear()
        TriggerMenu?.Clear()
        ClearForm()
        ClearPropertyInfoShellCollection()
        HandleDataFormBindingSwitch(_ObjectTag, False)
        HandleReferenceValidateOfExistenceSwitch(_ObjectTag, False)
        HandleRedrawRequests(_ObjectTag, False)
        HandleOnRequestFormLevelImageRedraw(_ObjectTag, False)
        HandleFormAddinContextRequests(_ObjectTag, False)
        Dispose(True)
        ' Take yourself off the Finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' The sender is the edited control, or Nothing when raised by SaveFormState, so handlers must
    ''' accept a Nothing sender.
    ''' </summary>
    Public Event DataChanged(ByVal sender As Object) Implements IDataForm.DataChanged
    Public Event OnChildPropertyMappingRequest As IChildPropertyMappingRequest.OnChildPropertyMappingRequestEventHandler Implements IChildPropertyMappingRequest.OnChildPropertyMappingRequest
    Public Event OnInputPropertyExtenderRequest As IInputPropertyExtenderRequest.OnInputPropertyExtenderRequestEventHandler Implements IInputPropertyExtenderRequest.OnInputPropertyExtenderRequest
    Public Event OnRequestPropertyMappingReferenceValidateOfExistence As IRequestPropertyMappingReferenceValidateOfExistence.OnRequestPropertyMappingReferenceValidateOfExistenceEventHandler Implements IRequestPropertyMappingReferenceValidateOfExistence.OnRequestPropertyMappingReferenceValidateOfExistence
    Public Event OnRequestPropertyInfoShellValidateOfExistence As IRequestPropertyInfoShellValidateOfExistence.OnRequestPropertyInfoShellValidateOfExistenceEventHandler Implements IRequestPropertyInfoShellValidateOfExistence.OnRequestPropertyInfoShellValidateOfExistence
    Public Event OnInputPropertyExtenderHandlerTest As IInputPropertyExtenderHandlerTest.OnInputPropertyExtenderHandlerTestEventHandler Implements IInputPropertyExtenderHandlerTest.OnInputPropertyExtenderHandlerTest
    Public Event OnCanShowPropertyExtensionControlRequest As IOnCanShowPropertyExtensionControlRequest.OnCanShowPropertyExtensionControlRequestEventHandler Implements IOnCanShowPropertyExtensionControlRequest.OnCanShowPropertyExtensionControlRequest
    Public Event OnInquireOnSupportForSpecialityBinding As IInquireOnSupportForSpecialityBinding.OnInquireOnSupportForSpecialityBindingEventHandler Implements IInquireOnSupportForSpecialityBinding.OnInquireOnSupportForSpecialityBinding


    ''' <summary>
    ''' Lets a host trigger its save path without an edit; listeners receive Nothing as the sender.
    ''' </summary>
    Public Sub SaveFormState()
        RaiseEvent DataChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Central change path for every control; A is the control and B the new value. It runs the
    ''' object's before-change hook, refreshes the pivots whose first target is this member, and
    ''' reapplies its display rule. It then raises DataChanged and OnIsDirty. For example, ticking a
    ''' trigger CheckBox named Show_Volume reapplies its rule and raises OnIsDirty(box,
    ''' "Show_Volume", True). An exception skips the remaining steps.
    ''' </summary>
    Private Sub HandleDataFormValueChanged(ByVal A As Object, ByVal B As Object)
        Try
            Try
                If TypeOf _ObjectTag Is IHandleOnBeforeReportDataChanged Then CType(_ObjectTag, IHandleOnBeforeReportDataChanged).OnBeforeReportDataChanged()
            Catch
            End Try

            ' A.Name is late-bound, so A must expose Name. Every caller passes a FrameworkElement.
            Dim _currentName As String = A.Name

            If _NeedTocheckAllBaseAbstractRequestMultiSelected Then
                __CustomBindingPivotList?.ForEach(Sub(M)
                                                      Try
                                                          If CType(M.DataTargets(0).Item1, PropertyInfoShell).Name = _currentName Then
                                                              M.GetBindingExpression(CustomBindingPivot.ValuePropProperty)?.UpdateTarget()
                                                          End If
                                                      Catch ex As Exception

                                                      End Try
                                                  End Sub)
            End If

            ProcessDisplayTrigger(A.Name)
            RaiseEvent DataChanged(A)
            RaiseEvent OnIsDirty(A, A.Name, B)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The binding's source update is forced here on LostFocus. On an unbound box the expression is
    ''' Nothing, the call fails quietly, and the edit is still reported.
    ''' </summary>
    Private Sub TextBoxOnTextChanged(ByVal A As Object, ByVal B As Object)
        Try
            CType(A, TextBox).GetBindingExpression(TextBox.TextProperty).UpdateSource()
        Catch

        End Try

        HandleDataFormValueChanged(A, CType(A, TextBox).Text)
    End Sub

#Region " Valueched Event Handlers "


    ''' <summary>
    ''' Items are ComboBoxItems and no SelectedValuePath is set, so SelectedValue is the item
    ''' itself. Its Tag gives the enum number, account ID or custom key reported as the new value.
    ''' </summary>
    Private Sub SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If ProcessValueChanged(sender, e) Then
            HandleDataFormValueChanged(sender, CType(CType(sender, ComboBox).SelectedValue, ComboBoxItem).Tag)
        End If

    End Sub

    Private Function ProcessValueChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) As Boolean
        Return True
    End Function

    Private Sub SelectionChangedForRedraw(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ReDrawForm()
    End Sub

    Private Sub SelectionChangedForLevelImageRedraw(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ReDrawFormImage()

    End Sub

    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        HandleDataFormValueChanged(sender, CType(sender, CheckBox).IsChecked)
    End Sub

    Private Sub SelectedColorChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Color))
        HandleDataFormValueChanged(sender, e.NewValue)
    End Sub

    Private Sub PenChanged(ByVal c As PenLineControl, ByVal propertyChangedEventArgs As System.ComponentModel.PropertyChangedEventArgs)
        HandleDataFormValueChanged(c, c.Pen)
    End Sub

    ''' <summary>
    ''' Any failure, such as no selected account, suppresses the change report.
    ''' </summary>
    Private Sub AccountSelectorSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            Dim AccountID As String = CType(sender, AccountSelector).GetSelectedAccount.accountID
            HandleDataFormValueChanged(sender, AccountID)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Reports the first newly added date, or Nothing when the selection was cleared.
    ''' </summary>
    Private Sub SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        HandleDataFormValueChanged(sender, If(e.AddedItems.Count > 0, e.AddedItems(0), Nothing))
    End Sub

    Private Sub SelectedDatesChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        HandleDataFormValueChanged(sender, CType(sender, Calendar).SelectedDate)
    End Sub

    Private Sub ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        HandleDataFormValueChanged(sender, e.NewValue)
    End Sub

#End Region

    ''' <summary>
    ''' ProcessObject(Nothing) detaches and unbinds, and ClearForm then removes the grids.
    ''' _ObjectTag keeps its old reference.
    ''' </summary>
    Public Sub Clear()
        ProcessObject(Nothing)
        ClearForm()
    End Sub

    Private Function CloneThickness(ByVal t As Thickness) As Thickness
        Dim _r As New Thickness(t.Left, t.Top, t.Right, t.Bottom)
        Return _r
    End Function

    Private Sub BindCustomControl(ByRef c As Control, ByVal e As PropertyInfoShell)
        RaiseEvent OnBindCustomControl(c, e)
    End Sub

    Private Sub UnBindCustomControl(ByVal c As Control)
        RaiseEvent OnUnBindCustomControl(c)
    End Sub

    ''' <summary>
    ''' Every shell is passed, but ApplyDisplayRule acts only on names registered in
    ''' DisplayTriggers. Each trigger's rule is therefore applied once after building.
    ''' </summary>
    Private Sub ApplyDisplayRules()
        If _IsBaseSetupInterface Then
            For Each p As PropertyInfoShell In PropertyInfoShellCollection
                ApplyDisplayRule(p)
            Next
        End If
    End Sub

    Private Sub ProcessDisplayTrigger(ByVal Name As String)
        If DisplayTriggers.ContainsKey(Name) Then ApplyDisplayRule(DisplayTriggers(Name))
    End Sub

    ''' <summary>
    ''' The source object returns a rule for the trigger property. Each listed row in the form grid
    ''' (Accordion1's first child) is found by "Row" plus the name and set to height 0 to hide or
    ''' Auto to show. Hidden rows keep their controls and bindings. Showing a row through a rule
    ''' also undoes a collapse made by a separator toggle.
    ''' </summary>
    Private Sub ApplyDisplayRule(ByVal p As PropertyInfoShell)
        Dim _rule As DataFormDisplayRule
        Dim _row As RowDefinition
        Dim _rows As RowDefinitionCollection
        If _IsBaseSetupInterface Then
            If p Is Nothing Then Return
            If DisplayTriggers.ContainsKey(p.Name) Then
                _rule = CType(p.SourceObject, IGenerateDataFormDisplayRules).GetDataFormDisplayRules(p.Name)
                _rows = CType(Accordion1.Children(0), Grid).RowDefinitions
                For Each _hide As String In _rule.HideProperties
                    _row = _rows.FirstOrDefault(Function(o) o.Name = "Row" & _hide)
                    If _row IsNot Nothing Then _row.Height = New GridLength(0)
                Next
                For Each _show As String In _rule.ShowProperties
                    _row = _rows.FirstOrDefault(Function(o) o.Name = "Row" & _show)
                    If _row IsNot Nothing Then _row.Height = New GridLength(1, GridUnitType.Auto)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a row for the separator. Its Row is set to the new row count, which is the index the
    ''' next property row will get, where toggling starts. For example, with 3 rows the separator
    ''' sits in row 3 and stores 4. Rows of separators that are not spacer-only are named
    ''' "FormSeparator_" plus that value, which marks where a toggle stops.
    ''' </summary>
    Private Sub AddSpacer(ByVal _Grid As Grid, ByVal _FormSeparatorAttribute As FormSeparatorAttribute)
        _Grid.RowDefinitions.Add(New RowDefinition)
        Dim _separator As New FormSeparator
        _separator.SetProperties(_FormSeparatorAttribute)
        _separator.Row = _Grid.RowDefinitions.Count
        ' Only expandable separators listen for toggles; the others are fixed headers or spacers.
        If _FormSeparatorAttribute.Expandable Then AddRemoveFormSeparatorHandlers(_separator, True)
        If Not _FormSeparatorAttribute.IsSpacerOnly Then
            _Grid.RowDefinitions.Last.Name = "FormSeparator_" & _separator.Row
            _Grid.RowDefinitions.Last.Tag = "-"
        End If
        Grid.SetRow(_separator, _Grid.RowDefinitions.Count - 1)
        Grid.SetColumn(_separator, 1)
        Grid.SetColumnSpan(_separator, _Grid.ColumnDefinitions.Count - 1)
        _Grid.Children.Add(_separator)
    End Sub

    Public Sub AddRemoveFormSeparatorHandlers(ByVal c As FormSeparator, ByVal IsAdding As Boolean)
        If IsAdding Then
            AddHandler c.OnToggle, AddressOf FormSeparator_OnToggle
        Else
            RemoveHandler c.OnToggle, AddressOf FormSeparator_OnToggle
        End If
    End Sub

    ''' <summary>
    ''' Collapsing saves each row's height in its Tag and sets it to 0; expanding restores the saved
    ''' height, or Auto when none was saved. The walk stops at the next row named FormSeparator.
    ''' Spacer-only rows have no name, so they fold with the section. A row already hidden by a
    ''' display rule saves 0 and stays hidden after expanding.
    ''' </summary>
    Private Sub FormSeparator_OnToggle(ByVal sender As FormSeparator, ByVal IsExpanded As Boolean)
        Try
            Dim _row As RowDefinition
            Dim _rows As RowDefinitionCollection = CType(Accordion1.Children(0), Grid).RowDefinitions
            Dim _start As Integer = sender.Row
            ' A separator at the end of the grid has no rows after it, so toggling does nothing.
            If Not _start > _rows.Count - 1 Then
                For i As Integer = _start To _rows.Count - 1
                    _row = _rows(i)
                    If _row IsNot Nothing Then
                        If _row.Name <> Nothing AndAlso _row.Name.StartsWith("FormSeparator") Then
                            Exit For
                        End If
                        If sender.Expanded Then
                            If _row.Tag Is Nothing Then
                                _row.Height = New GridLength(1, GridUnitType.Auto)
                            Else
                                _row.Height = _row.Tag
                            End If
                        Else
                            _row.Tag = _row.Height
                            _row.Height = New GridLength(0)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The 16-pixel button sits just left of the input. Its Tag is the property name sent to the
    ''' object on click, and the "ActionButton_" name prefix is how ClearFrameworkElement recognises
    ''' it.
    ''' </summary>
    Private Sub AddActionButton(ByVal _Grid As Grid, ByVal _rowIndex As Integer, ByVal _ColumnIndex As Integer, ByVal _BoundControl As Control, ByVal _PropertyInfo As PropertyInfoShell, ByVal _SourceObject As IDataformSupportActionButtonResponse)
        Dim _button As New Button
        Dim _att As ActionButtonAttribute = CType(Attribute.GetCustomAttribute(_PropertyInfo, GetType(ActionButtonAttribute), True), ActionButtonAttribute)
        With _button
            .Width = 16
            .Height = 16
            .ToolTip = _att.ToolTip
            .Tag = _PropertyInfo.Name
            .Name = "ActionButton_" & _PropertyInfo.Name
            .Margin = CloneThickness(ControlsMargin)
        End With
        Grid.SetColumn(_button, _ColumnIndex - 1)
        Grid.SetRow(_button, _rowIndex)
        _Grid.Children.Add(_button)
        AddRemoveTextButtonHandlers(_button, True)
    End Sub

    ''' <summary>
    ''' The click is marked handled, and the object's response is deferred through the dispatcher so
    ''' it runs after the click finishes routing.
    ''' </summary>
    Private Sub ProcessActionButton(ByVal b As Object, ByVal e As RoutedEventArgs)
        Try
            e.Handled = True
            Me.Dispatcher.BeginInvoke(New Action(Sub() CType(_ObjectTag, IDataformSupportActionButtonResponse).ProcessActionButton(b.Tag)))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Combines the item's full type name with AddinInfo.Tag when AddinInfo is set. For example,
    ''' type Ns.Settings with Tag X1 gives "Ns.SettingsX1". DataFormItem must be set.
    ''' </summary>
    Public Function GetDeafultSettingsName() As String
        If AddinInfo Is Nothing Then
            Return DataFormItem.GetType.FullName
        Else
            Return DataFormItem.GetType.FullName & AddinInfo.Tag
        End If
    End Function

    ''' <summary>
    ''' After a successful save, the buttons are refreshed so Load Default appears now that a stored
    ''' default exists.
    ''' </summary>
    Public Sub MakeDefault()
        If MasterHolder.GetMaster.Applications.IO.SaveDefaultFormSetting(DataFormItem, GetDeafultSettingsName()) Then
            If Not HideMakeDefaultSavedMessage Then Xceed.Wpf.Toolkit.MessageBox.Show("Settings saved!")
            ShowHideLoadSaveDefaultButtons()
        Else
            If Not HideMakeDefaultSavedMessage Then Xceed.Wpf.Toolkit.MessageBox.Show("Settings not saved!")
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the item cannot use defaults or nothing was loaded. Otherwise the loaded
    ''' object replaces DataFormItem, which rebuilds the form around it.
    ''' </summary>
    Public Function LoadDefaultSettings() As Boolean
        If IOApplication.CanLoadSaveDefaults(DataFormItem) Then
            Dim _obj As Object = MasterHolder.GetMaster.Applications.IO.LoadDefaultFormSetting(DataFormItem, GetDeafultSettingsName())
            If _obj IsNot Nothing Then
                DataFormItem = _obj
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Export and Copy read the current item. Import and Paste load data into it and then reassign
    ''' it so the form shows the new values. Paste accepts only SuperBaseAbstract items and asks for
    ''' confirmation when the clipboard XML's root name differs from the item's full type name. Any
    ''' failure is discarded.
    ''' </summary>
    Private Sub ImportExport1_OnToolButtonClick(ByVal ButtonType As ImportExportMinButtonBar.ButtonTypes) Handles ImportExport1.OnToolButtonClick
        Try
            Select Case ButtonType
                Case ImportExportMinButtonBar.ButtonTypes.Export
                    MasterHolder.GetMaster.Applications.IO.Export(DataFormItem)
                Case ImportExportMinButtonBar.ButtonTypes.Import
                    If MasterHolder.GetMaster.Applications.IO.Import(DataFormItem, "Setting") Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Import Complete!")
                        DataFormItem = DataFormItem
                    End If
                Case ImportExportMinButtonBar.ButtonTypes.Copy
                    Helpers.ClipboardHelper.SetText(DataFormItem)
                Case ImportExportMinButtonBar.ButtonTypes.Paste
                    Try
                        If TypeOf DataFormItem Is SuperBaseAbstract Then
                            Dim xe As XElement = IOApplication.LoadFromTextToElement(Helpers.ClipboardHelper.GetClipboardItem().Data)
                            If xe Is Nothing Then Return
                            Dim _continue As Boolean = True
                            If DataFormItem IsNot Nothing Then _continue = xe.Name.LocalName = DataFormItem.GetType.FullName OrElse Xceed.Wpf.Toolkit.MessageBox.Show("You are attempting to paste data from a different type. Do you wish to continue?", "Warning", MessageBoxButton.YesNo) = MessageBoxResult.Yes
                            If _continue Then
                                CType(DataFormItem, SuperBaseAbstract).Load(xe)
                                DataFormItem = DataFormItem
                            End If
                        End If
                    Catch ex As Exception
                    End Try
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A custom form always hides the bar. Otherwise the bar shows only while an object is present,
    ''' and ShowImportExportControl can still force it collapsed.
    ''' </summary>
    Private Sub ShowHideImportExportButtons()
        Dim _visibility As Visibility = Visibility.Visible
        If CustomForm Is Nothing Then
            _visibility = If(_ObjectTag Is Nothing, Visibility.Collapsed, Visibility.Visible)
        Else
            _visibility = Visibility.Collapsed
        End If
        If ShowImportExportControl <> Visibility.Visible Then _visibility = Visibility.Collapsed
        ImportExport1.Visibility = _visibility
    End Sub

    ''' <summary>
    ''' Gives the object its before-redraw hook, clears the grids, then reassigns the item so
    ''' ProcessObject rebuilds every row with fresh values and handlers.
    ''' </summary>
    Private Sub ReDrawForm()
        If DataFormItem IsNot Nothing AndAlso TypeOf DataFormItem Is IHandleOnBeforeFormRedraw Then CType(DataFormItem, IHandleOnBeforeFormRedraw).OnBeforeFormRedraw()
        ClearForm()
        DataFormItem = DataFormItem
    End Sub

    ''' <summary>
    ''' Refreshes only the existing Image element in place, without rebuilding the rows.
    ''' </summary>
    Private Sub ReDrawFormImage()
        If _ContainsIDataFormDisplayImagePerForm AndAlso AddinInfo IsNot Nothing AndAlso _DataFormImage IsNot Nothing Then
            Try
                Dim _ImageDetails As ImageDisplayDetails = CType(_ObjectTag, IDataFormDisplayImagePerForm).GetImageDisplayDetailsPerForm(AddinInfo)
                If _ImageDetails IsNot Nothing Then
                    _ImageDetails.GetCachedImagePath()
                    _ImageDetails.CreateRemoveImagePlaceHolderAsNeed()
                End If
                If _ImageDetails IsNot Nothing AndAlso _ImageDetails.CanDisplayImage Then
                    With _DataFormImage
                        .Margin = CloneThickness(ControlsMargin)
                        .Source = _ImageDetails.GetImageSource()
                        If _ImageDetails.HasToolTip Then .ToolTip = New ToolTip
                    End With
                    If _ImageDetails.HasToolTip Then
                        With CType(_DataFormImage.ToolTip, ToolTip)
                            .Content = New TextBlock
                        End With
                        With CType(_DataFormImage.ToolTip.Content, TextBlock)
                            .MaxWidth = 150
                            .TextWrapping = TextWrapping.Wrap
                        End With
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub btnMakeDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnMakeDefault.Click
        MakeDefault()
    End Sub

    Private Sub btnLoadDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnLoadDefault.Click
        If LoadDefaultSettings() Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Settings Loaded!")
        Else
            Xceed.Wpf.Toolkit.MessageBox.Show("Settings not loaded!")
        End If
    End Sub

    ''' <summary>
    ''' Load Default needs both support for defaults and a stored default; Make Default needs only
    ''' the support.
    ''' </summary>
    Private Sub ShowHideLoadSaveDefaultButtons()
        With MasterHolder.GetMaster.Applications.IO
            ShowLoadDefaultButton = IOApplication.CanLoadSaveDefaults(DataFormItem) AndAlso .DefaultFormSettingExist(DataFormItem)
            ShowMakeDefaultButton = IOApplication.CanLoadSaveDefaults(DataFormItem)
        End With
    End Sub

    ''' <summary>
    ''' After the host adds a mapping, the indicator of the control the menu was opened from is
    ''' refreshed by asking the host again for this property's mapping state.
    ''' </summary>
    Public Sub OnPropertyExtensionAdd(ByVal p As PropertyInfoShell) Implements IHandlePropertyExtensionMapRequestNotification.OnPropertyExtensionAdd
        If TriggerMenu.PlacementTarget IsNot Nothing AndAlso TypeOf TriggerMenu.PlacementTarget Is PropertyExtensionControl Then CType(TriggerMenu.PlacementTarget, PropertyExtensionControl).Indicator = IsPropertyInfoShellMappedInPropertyExtenderHandler(p)
    End Sub

    Public Sub OnPropertyExtensionRemove(ByVal p As PropertyInfoShell) Implements IHandlePropertyExtensionMapRequestNotification.OnPropertyExtensionRemove
        If TriggerMenu.PlacementTarget IsNot Nothing AndAlso TypeOf TriggerMenu.PlacementTarget Is PropertyExtensionControl Then CType(TriggerMenu.PlacementTarget, PropertyExtensionControl).Indicator = IsPropertyInfoShellMappedInPropertyExtenderHandler(p)
    End Sub

    ''' <summary>
    ''' For a BoxInput, the reference is updated and the mapping editor shown; the addition is
    ''' accepted only when the dialog returns Yes. GroupedMappingKey is auto-set even when the
    ''' dialog is declined. Other input types are always accepted, and any exception rejects the
    ''' addition.
    ''' </summary>
    Public Function OnPropertyExtensionValidationAdd(ByVal p As PropertyMappingReference, ByVal i As InputBase) As Boolean Implements IHandlePropertyExtensionMapRequestValidation.OnPropertyExtensionValidationAdd
        Try
            If TypeOf i Is BoxInput Then
                CType(i, BoxInput).UpdatePropertyMappingReference(p)
                Dim _result As Boolean = ObjectEditorDialog.ShowEditorDialog(p, "Property Mapping Editor") = MessageBoxResult.Yes
                If p.Auto_Set_GroupedMappingKey Then p.GroupedMappingKey = p.PropertyName
                Return _result
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removals are always accepted without a prompt.
    ''' </summary>
    Public Function OnPropertyExtensionValidationRemove(ByVal p As PropertyMappingReference, ByVal i As InputBase) As Boolean Implements IHandlePropertyExtensionMapRequestValidation.OnPropertyExtensionValidationRemove
        Return True
    End Function

    Public Event OnUpdatePropertyMapIndicator(ByVal ControlGUID As String, ByVal HasMaps As Boolean)

    Private Sub RedrawIndicator(ByVal A As String, ByVal B As Boolean)

        RaiseEvent OnUpdatePropertyMapIndicator(A, B)

    End Sub
End Class
