' A WPF header control that hosts a QuoteEntry for symbol input and a drop-down of link channels,
' and re-raises the entry's events to its owner. The constructor puts the entry into SymbolGroup,
' fills the channel list and subscribes to the shared MainUI.LinkHeaderEventManager. SendLink
' overloads publish an item tagged with this instance's ID and selected channel, while
' LinkNotificationHandler passes on incoming items from other headers on a matching channel. The
' layout methods store the selected channel index, and Dispose ends the subscription and releases
' the entry.
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Abstracts.SuperSubBaseAbstract
Imports garleDor.Interfaces
Imports garleDor.Tools

Public NotInheritable Class SymbolLinkHeader : Inherits UserControl : Implements ILayout, IDisposable

    Private WithEvents _QuoteEntry As New QuoteEntry
    Public Event OnSymbolChange(ByVal q As Quote)
    ''' <summary>
    ''' A fresh GUID per instance, sent as the SourceID of outgoing links so that this header can
    ''' recognise and skip its own notifications.
    ''' </summary>
    Private ID As String = Guid.NewGuid.ToString
    Public Event OnRemoveButtonClicked()
    Public Event OnConfigure(ByVal e As ConfigurationHelperButtonArguments)
    Public Event AfterShowSymbolLookUpAutoSet()
    Private _ClearSymbolEntryOnKeyEnter As Boolean = True
    Private Disposed As Boolean

    Public ReadOnly Property QuoteEntry() As QuoteEntry
        Get
            Return _QuoteEntry
        End Get
    End Property

    Public ReadOnly Property ControlsLeft() As StackPanel
        Get
            Return CustomControlsLeft
        End Get
    End Property

    Public Property ShowCustomControlsRight() As Boolean
        Get
            ' The getter reports True only for Visible, so a Hidden value reads back as False; the
            ' setter converts through ToVisibilityCollasped.
            Return CustomControlsRight.Visibility = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            CustomControlsRight.Visibility = value.ToVisibilityCollasped
        End Set
    End Property

    Public Property ShowCustomControlsLeft() As Boolean
        Get
            Return CustomControlsLeft.Visibility = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            CustomControlsLeft.Visibility = value.ToVisibilityCollasped
        End Set
    End Property

    Public Property ShowBackgroundGraphic() As Boolean
        Get
            Return LogoRectangle.Visibility = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            LogoRectangle.Visibility = value.ToVisibilityCollasped
        End Set
    End Property

    Public Property ShowAddbutton() As Boolean
        Get
            ' AddButton holds a Visibility value on the entry, so the boolean is converted both
            ' ways here.
            Return _QuoteEntry.AddButton = Visibility.Visible
        End Get
        Set(ByVal b As Boolean)
            _QuoteEntry.AddButton = b.ToVisibilityCollasped
        End Set
    End Property

    Public Property ShowRemovebutton() As Boolean
        Get
            Return _QuoteEntry.ShowRemoveButton = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            _QuoteEntry.ShowRemoveButton = value.ToVisibilityCollasped
        End Set
    End Property

    Public Property ShowSymbolLookUp() As Boolean
        Get
            Return _QuoteEntry.ShowOptionsSymbolLookUp = Visibility.Visible
        End Get
        Set(ByVal b As Boolean)
            _QuoteEntry.ShowOptionsSymbolLookUp = b.ToVisibilityCollasped
        End Set
    End Property

    Public Property ClearSymbolEntryOnKeyEnter() As Boolean
        Get
            Return _ClearSymbolEntryOnKeyEnter
        End Get
        Set(ByVal value As Boolean)
            _ClearSymbolEntryOnKeyEnter = value
        End Set
    End Property

    Public Property ConfigureVisibility() As Visibility
        Get
            Return btncon.Visibility
        End Get
        Set(ByVal v As Visibility)
            btncon.Visibility = v
        End Set
    End Property

    Public Property LinkDropVisibility() As Visibility
        Get
            Return LinksDropDown.Visibility
        End Get
        Set(ByVal v As Visibility)
            LinksDropDown.Visibility = v
        End Set
    End Property

    Public Property SymbolInputVisibility() As Visibility
        Get
            Return SymbolGroup.Visibility
        End Get
        Set(ByVal v As Visibility)
            SymbolGroup.Visibility = v
        End Set
    End Property

    Public Event OnLinkNotificationDestination(ByVal sender As Object, ByVal l As LinkDataRouter)
    ''' <summary>
    ''' Created in New and disposed in Dispose; it keeps this instance attached to the shared event
    ''' manager until then.
    ''' </summary>
    Private Subscription As IDisposable
    ''' <summary>
    ''' Will automatically add a link value as link 1/2/3... when _QuoteEntry.AutoSetupSymbolLookUp = True
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSetupSymbolLookUp As Boolean
        Get
            Return _QuoteEntry.AutoSetupSymbolLookUp
        End Get
        Set(ByVal value As Boolean)
            _QuoteEntry.AutoSetupSymbolLookUp = value
        End Set
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SymbolGroup.Children.Add(_QuoteEntry) ' Ticket
        CreateLinksList()
        ' Every OnNotification raised by the shared manager has its Arg cast to LinkDataRouter and
        ' handled with a Nothing sender.
        Subscription = Observable.FromEventPattern(Of NotificationEventArgs)(MainUI.LinkHeaderEventManager, "OnNotification").Subscribe(Sub(x) LinkNotificationHandler(Nothing, CType(x.EventArgs.Arg, LinkDataRouter)))
    End Sub
    Private Sub CreateLinksList()
        LinksDropDown.Items.Clear()
        ' Items are "Link 1" to "Link 10" at indexes 0 to 9, then "None" at 10 and "All" at 11;
        ' saved layouts depend on this order.
        For i As Integer = 1 To 10
            LinksDropDown.Items.Add("Link " & i)
        Next
        LinksDropDown.Items.Add("None")
        LinksDropDown.Items.Add("All")
        Try
            ' With no selection the list starts on index 0, "Link 1"; any error from setting it is
            ' swallowed.
            If LinksDropDown.SelectedItem Is Nothing Then LinksDropDown.SelectedIndex = 0
        Catch : End Try
    End Sub
    Private Sub SymbolLinkHeader_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps the inner dock panel as wide as the control itself.
        DockPanel1.Width = e.NewSize.Width
    End Sub
    Private Sub LinkNotificationHandler(ByVal sender As Object, ByVal l As LinkDataRouter)
        Try
            ' A notification is forwarded only if it came from another header, the drop-down is
            ' visible, and either the channels match and are not "None", or this header is set to
            ' "All". For example, a header on "Link 2" accepts a "Link 2" item, while a header on
            ' "All" accepts items tagged "Link 5" or "None". Errors such as a Nothing router are
            ' swallowed.
            If l.SourceID <> ID AndAlso LinksDropDown.Visibility = Visibility.Visible AndAlso ((LinksDropDown.SelectedValue = l.LinkDropDownID AndAlso Not LinksDropDown.SelectedValue = "None") OrElse LinksDropDown.SelectedValue = "All") Then
                RaiseEvent OnLinkNotificationDestination(Me, l)
            End If
        Catch : End Try
    End Sub
    Public Sub SendLink(ByVal q As IConvertToQuote)
        SendLink(q.ConvertToQuote)
    End Sub
    ''' <summary>
    ''' Account selections are published only when the layout config enables
    ''' SyncAccountsDropDownAction; otherwise the call does nothing.
    ''' </summary>
    Public Sub SendLink(ByVal q As AccountBase)
        If MasterHolder.GetMaster.Applications.Config.Layout.SyncAccountsDropDownAction = False Then Return
        PrivateSendLink(q)
    End Sub
    Public Sub SendLink(ByVal q As Quote)
        Try
            PrivateSendLink(q)
        Catch : End Try
    End Sub
    Public Sub PrivateSendLink(ByVal q As BaseAbstract)
        Try
            ' The router carries this instance's ID, the item and the selected channel text, which
            ' receivers compare in LinkNotificationHandler; failures are swallowed.
            MainUI.LinkHeaderEventManager.SendNotification(New LinkDataRouter(ID, q, LinksDropDown.SelectedValue))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These handlers re-raise the entry's events unchanged, so owners subscribe to the header
    ''' rather than to the inner QuoteEntry.
    ''' </summary>
    Private Sub _QuoteEntry_AfterShowSymbolLookUpAut() Handles _QuoteEntry.AfterShowSymbolLookUpAutoSet
        RaiseEvent AfterShowSymbolLookUpAutoSet()
    End Sub

    Private Sub _QuoteEntry_OnRemoveButtonClicked() Handles _QuoteEntry.OnRemoveButtonClicked
        RaiseEvent OnRemoveButtonClicked()
    End Sub

    Private Sub _QuoteEntry_OnSymbolChange(ByVal q As Quote) Handles _QuoteEntry.OnSymbolChange
        RaiseEvent OnSymbolChange(q)
    End Sub
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        Dim EX As XElement = e.Element(GetXElementName(Me))
        ' When the element for this control is absent, the current selection stays; when the
        ' "Link" attribute is missing, the default "0" selects "Link 1".
        If EX IsNot Nothing Then LinksDropDown.SelectedIndex = LoadAttributeShared(EX, "Link", CStr(0))
    End Sub

    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        Dim EX As XElement = CreateNewXElement(Me)
        ' Only the index is saved, not the channel text, so it must match the item order built in
        ' CreateLinksList.
        SaveAttributeShared(EX, "Link", LinksDropDown.SelectedIndex)
        e.Add(EX)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated calls harmless; it is set even when disposing is False, though
        ' then nothing is released.
        If Not Disposed Then
            If disposing Then
                ' Ending the subscription first stops notifications from reaching a header that is
                ' being torn down.
                Subscription.Dispose()
                ' The entry is removed from the visual tree before it is disposed and cleared.
                SymbolGroup.Children.Clear()
                If LinksDropDown IsNot Nothing Then LinksDropDown.Items.Clear()
                If _QuoteEntry IsNot Nothing Then
                    _QuoteEntry.Dispose()
                    _QuoteEntry = Nothing
                End If
            End If
        End If
        Disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Configuration requests from btncon are passed on to the owner unchanged.
    ''' </summary>
    Private Sub btn_OnConfigure(ByVal e As ConfigurationHelperButtonArguments) Handles btncon.OnConfigure
        RaiseEvent OnConfigure(e)
    End Sub

End Class
