' Shows quotes from a shared quote pool, narrowed to the securities of one category picked in a
' combo box. The categories and their member entries are read from an embedded XML resource.
' Choosing a category starts a short timer, and its tick clears the filter, drops this view's
' subscription and requests each listed security again under this view's ItemGUID. The list shows
' the pool through a collection view filtered by myFilter, which is refilled on each load. Dispose
' detaches the filter, the sources and the subscription.
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Tools

Partial Public NotInheritable Class gsTT_Market_View : Implements ILayout, ISubscribe, IWindowsSetup, IDisposable


    ''' <summary>
    ''' Wraps the pool's Items collection, so this control can filter its own view without
    ''' reordering or removing items in the shared collection.
    ''' </summary>
    Private cvs As New CollectionViewSource
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID
    Private myFilter As New BaseFilter

    ''' <summary>
    ''' Debounces category changes: SelectionChanged only starts it, and the tick stops it before
    ''' reloading, so each start gives one reload.
    ''' </summary>
    Private WithEvents dt As New DispatcherTimer()
    Private _disposed As Boolean


    Sub New()
        InitializeComponent()
        InitializeSubComponents()
    End Sub


    ' Loading LAYOUT
    Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
    End Sub

    ' Save LAYOUT
    Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
    End Sub

    ' Set the default Window Size, wether it can save to layout or not and if its resizeble
    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New WindowsSetup() With {
               .Width = 200,
               .Height = 200,
               .MinHeight = 130,
               .MinWidth = 130,
               .CanResize = True,
               .SavesToLayout = True,
               .Title = "ETF Market View"
           }
        End Get
    End Property


    Public Sub InitializeSubComponents()
        'Add code for initiating your properties and initial values.

        dt.Stop()
        dt.Interval = TimeSpan.FromMilliseconds(10)

        ' Setting SelectedIndex inside LoadDropDowns raises SelectionChanged, but the load waits
        ' for the timer tick, so ItemGUID and cvs are already set when it runs.
        LoadDropDowns()
        ItemGUID = Guid.NewGuid.ToString

        cvs.Source = A.MasterHolder.GetMaster.DataManager.PoolOfQuotes.Items

        cvs.View.Filter = AddressOf myFilter.IsFiltered
        MarketList.ItemsSource = cvs.View

    End Sub

#Region "PRIVATES"

    Private Function LoadXML() As XDocument
        Return ToolSet.LoadXML("/;component/Resources/Data/Market_View.xml")

    End Function

    Private Sub LoadDropDowns()
        ' Stops categories from being added twice if this runs again.
        If ComboBox1.Items.Count <> 0 Then Return
        Dim doc = LoadXML()
        Dim newItem As ComboBoxItem

        Dim VisibleCategory As Boolean

        For Each item In doc.Elements.First.Elements
            VisibleCategory = True
            If item.Attribute("visible") IsNot Nothing Then
                ' The attribute text is converted to Boolean implicitly, and a category without
                ' the attribute stays visible.
                VisibleCategory = item.Attribute("visible").Value

            End If

            If VisibleCategory Then
                newItem = New ComboBoxItem
                ' The Category text is what the user sees, while the ID kept in Tag is what
                ' LoadQuotesToLaukui matches against.
                newItem.Content = item.Attribute("Category").Value
                newItem.Tag = item.Attribute("ID").Value
                ComboBox1.Items.Add(newItem)
            End If


        Next

        ComboBox1.SelectedIndex = 0

        doc = Nothing
        newItem = Nothing

    End Sub

    Private Sub AddToRequest(ByVal quote As QuotePlus)
        ' For example, "Dynamic Energy Portfolio" becomes "Energy".
        quote.Title = quote.Title.Replace("Dynamic", "").Replace("Portfolio", "").Trim
        myFilter.Add(quote)
        ' The request is tagged with ItemGUID, so UnSubscribe with the same GUID can release it
        ' later.
        A.MasterHolder.GetMaster.DataManager.AddToRequest(quote, False, ItemGUID)

    End Sub

    Private Sub LoadQuotesToLaukui()
        ' The filter is emptied and the old subscription is dropped before the new category's
        ' quotes are requested, so quotes from the previous category do not stay in the filter.
        myFilter.Clear()
        A.MasterHolder.GetMaster.DataManager.PoolOfQuotes.UnSubscribe(Me.ItemGUID)
        Dim doc = LoadXML()
        Dim CS As String
        Dim ItemID As String = ComboBox1.SelectedItem.tag

        Dim VisibleCategory As Boolean

        For Each item In doc.Elements.First.Elements
            VisibleCategory = True
            If item.Attribute("visible") IsNot Nothing Then
                VisibleCategory = item.Attribute("visible").Value

            End If

            If VisibleCategory Then
                CS = item.Attribute("ID").Value

                ' Only the first visible category whose ID matches is loaded, and each of its
                ' child elements becomes one requested quote.
                If CS = ItemID Then
                    For Each ETF In item.Elements
                        AddToRequest(New QuotePlus(ETF))
                    Next
                    Exit For
                End If
            End If


        Next

        doc = Nothing

        ' Assigning the filter again makes the view re-test every pool item against the refilled
        ' filter.
        cvs.View.Filter = AddressOf myFilter.IsFiltered
    End Sub

#End Region

    Private Sub LayoutRoot_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles LayoutRoot.SizeChanged
        ' Leaves an 8 pixel margin in width and 16 pixels below the combo box in height.
        MarketList.Width = e.NewSize.Width - 8
        MarketList.Height = Me.Stack1.ActualHeight - (Me.ComboBox1.ActualHeight + 16)
    End Sub

    Protected Sub Dispose(disposing As Boolean)

        ' The filter is detached before the sources are cleared. A second call does nothing
        ' because _disposed is set.
        If (Not Me._disposed) Then
            If (disposing) Then

                myFilter.Clear()
                cvs.View.Filter = Nothing
                dt = Nothing

                MarketList.ItemsSource = Nothing
                cvs.Source = Nothing
                myFilter = Nothing

                A.MasterHolder.GetMaster.DataManager.PoolOfQuotes.UnSubscribe(Me.ItemGUID)
                Me.LayoutRoot.Children.Clear()
            End If
        End If
        Me._disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub ComboBox1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
        dt.Start()
    End Sub

    Private Sub dt_Tick(sender As Object, e As EventArgs) Handles dt.Tick
        dt.Stop()
        LoadQuotesToLaukui()
    End Sub

    Private Sub SecurityClicked(sender As Object, e As MouseButtonEventArgs)
        ' Copies the symbol of the clicked row into Ticker. The sender's DataContext must be a
        ' Quote.
        Me.Ticker.Text = CType(sender.DataContext, Quote).symbol
    End Sub


End Class
