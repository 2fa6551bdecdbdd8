' Shows the items of one news feed in a grid and keeps retrying until that feed is available on
' disc. ContextChange takes a navigation, switches which panels are visible and stores the
' navigation as DataContext. For a link it asks LoadFeedFromDisc for the stored feed; while none
' is there, a two-second DispatcherTimer calls it again until it succeeds or the context stops
' being a link. A loaded feed is copied into NewsList, which the grid reads through a
' CollectionViewSource, and then OnSydicationFeedLoaded is raised. The indicator checkbox reads
' and writes UseAsIndicator on the news source looked up for the current link.
Imports System.ServiceModel.Syndication
Imports System.Windows.Data
Imports A
Imports garleDor.Abstracts
Imports garleDor.Core

Partial Public NotInheritable Class NewPlus_Feed
    Implements IDisposable
    Implements Interfaces.ILayout

    ''' <summary>
    ''' Source behind the indicator checkbox; it is Nothing while no link is shown, and writes to it
    ''' then fail inside an empty Catch.
    ''' </summary>
    Private ns As NewsSource = New NewsSource
    Private cvs As CollectionViewSource = New CollectionViewSource()
    ''' <summary>
    ''' The grid is bound to this collection through cvs.View, so clearing or adding items here
    ''' updates the grid without rebinding.
    ''' </summary>
    Private NewsList As ObjectModel.ObservableCollection(Of SyndicationItem) = New ObjectModel.ObservableCollection(Of SyndicationItem)
    Private WithEvents _News As NewsApplication = MasterHolder.GetMaster.Applications.News
    Public Event OnSydicationFeedLoaded(s As SyndicationFeed)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        cvs = New CollectionViewSource
        cvs.Source = NewsList
        Me.DataGrid1.ItemsSource = cvs.View
        ' The timer is only configured here; ContextChange and LoadFeedFromDisc start it when a
        ' link's feed is not yet on disc.
        dt.Interval = TimeSpan.FromSeconds(2)
        dt.Stop()

    End Sub

    ''' <summary>
    ''' Replaces the whole list before raising the event, so handlers run with the grid already
    ''' filled.
    ''' </summary>
    Private Sub Feedcompl(f As SyndicationFeed)
        NewsList.Clear()

        f.Items.ToList.ForEach(Sub(i) NewsList.Add(i))
        RaiseEvent OnSydicationFeedLoaded(f)
    End Sub
    ''' <summary>
    ''' Setzt das Control in den Ausgangszustand
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub ContextChange(ByVal e As Abstracts.NewsSourceNavigation)


        ns = Nothing
        ' Visibility follows the navigation type: the grid and checkbox depend on it being a link,
        ' the startup panel on configuration, and the find panel on anything but configuration.
        Me.DataGrid1.Visibility = UIHelper.ToVisibilityCollasped(e.NavigationType = NewsSourceNavigation.EnumType.Link)
        Me.FindPanel.Visibility = UIHelper.ToVisibilityCollasped(e.NavigationType <> NewsSourceNavigation.EnumType.Configuration)
        Me.News_Startup1.Visibility = UIHelper.ToVisibilityCollasped(e.NavigationType = NewsSourceNavigation.EnumType.Configuration)
        Me.UseasTradeIndicator.Visibility = UIHelper.ToVisibilityCollasped(e.NavigationType = NewsSourceNavigation.EnumType.Link)
        ' dt_Tick reads this DataContext to decide which source to poll, or whether to stop.
        Me.DataContext = e
        NewsList.Clear()
        Select Case e.NavigationType
            Case Abstracts.NewsSourceNavigation.EnumType.Link 'NewsSource Aus Library laden
                If LoadFeedFromDisc(e) = False Then
                    Me.dt.Start()
                End If
                ' ns is assigned before IsChecked is set, because changing IsChecked raises
                ' Checked or Unchecked and that handler writes the value back into ns.
                Me.ns = MasterHolder.GetMaster.Applications.News.GetByGUID(e.NewsSourceGUID)
                Try
                    UseasTradeIndicator.IsChecked = ns.UseAsIndicator
                Catch
                End Try
            Case Else
                ' Any other navigation stops polling left over from a previous link.
                Me.dt.Stop()

        End Select
    End Sub


    Private WithEvents dt As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer

    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        ' The flag makes every Dispose call after the first do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Me.dt.Stop()
                Me.dt = Nothing
                Me.DataGrid1.ItemsSource = Nothing
                Me.cvs.Source = Nothing
                Me.cvs = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub NewPlus_Feed_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Me.DataGrid1.Width = Me.LayoutRoot.ActualWidth
        ' Example: LayoutRoot 300 high with a visible find panel 40 high gives the grid 260;
        ' Math.Abs keeps the result non-negative if the panel is taller.
        Me.DataGrid1.Height = Math.Abs(Me.LayoutRoot.ActualHeight - If(Me.FindPanel.Visibility = System.Windows.Visibility.Visible, Me.FindPanel.ActualHeight, 0))
        News_Startup1.Width = LayoutRoot.ActualWidth
        News_Startup1.Height = LayoutRoot.ActualHeight
    End Sub

    Public Sub LoadLayout(e As XElement) Implements Interfaces.ILayout.LoadLayout

    End Sub

    Public Sub SaveLayout(e As XElement) Implements Interfaces.ILayout.SaveLayout

    End Sub

    Private Function LoadFeedFromDisc(ByVal s As Abstracts.NewsSourceNavigation) As Boolean
        ' A missing result and one without RawData both count as not loaded: the source is named
        ' as LoadPriority and the timer keeps running. A loaded feed clears LoadPriority and fills
        ' the grid.
        Dim f = MasterHolder.GetMaster.Applications.News.LoadFeedFromDisc(s.NewsSourceGUID)
        If f Is Nothing Then
            MasterHolder.GetMaster.Applications.News.LoadPriority = s.NewsSourceGUID
            dt.Start()

        Else
            If f.RawData = Nothing Then
                MasterHolder.GetMaster.Applications.News.LoadPriority = s.NewsSourceGUID

                dt.Start()
            Else
                MasterHolder.GetMaster.Applications.News.LoadPriority = Nothing
                Feedcompl(f.Feed)

            End If

        End If

        ' True once a feed was shown, so the timer polls until the download is on disc.
        Return f IsNot Nothing AndAlso f.RawData <> Nothing

    End Function


    ''' <summary>
    ''' Polls only while DataContext is a link navigation; a context of any other kind, or none,
    ''' stops the timer.
    ''' </summary>
    Private Sub dt_Tick(sender As Object, e As EventArgs) Handles dt.Tick
        If Me.DataContext IsNot Nothing Then
            If TypeOf Me.DataContext Is NewsSourceNavigation Then
                With CType(Me.DataContext, NewsSourceNavigation)
                    Select Case .NavigationType
                        Case NewsSourceNavigation.EnumType.Link 'NewsSource Aus Library laden
                            If LoadFeedFromDisc(CType(Me.DataContext, NewsSourceNavigation)) Then
                                Me.dt.Stop()
                            End If
                        Case Else
                            Me.dt.Stop()

                    End Select
                End With
            Else
                Me.dt.Stop()
            End If
        Else

            Me.dt.Stop()

        End If

    End Sub
    ''' <summary>
    ''' Wird periodisch vom Tabcontrol ausgelöst, um inhalte aktuell zu halten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh()
        'NA
    End Sub


    ''' <summary>
    ''' One handler serves both Checked and Unchecked and copies the checkbox state to the source;
    ''' with no source the exception is swallowed and nothing is stored.
    ''' </summary>
    Private Sub UseasTradeIndicator_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles UseasTradeIndicator.Checked, UseasTradeIndicator.Unchecked
        Try
            ns.UseAsIndicator = UseasTradeIndicator.IsChecked
        Catch
        End Try
    End Sub
End Class
