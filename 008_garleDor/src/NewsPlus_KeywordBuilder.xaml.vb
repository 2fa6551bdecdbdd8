' Keeps the keywords of one news source in a separate working copy that the DataGrid edits, and
' copies that working set back onto the stored source whenever a save is triggered. ContextChange
' first flushes edits to the previous source and then loads the new source's keywords, with empty
' ones removed, into the working set. News navigation instead hides the editing controls and
' leaves the working set empty. The grid is bound once, in the constructor, to a view over the
' working set's Keywords collection, so that collection is only ever cleared and refilled.
' ReadyForSave copies the keywords back, asks the news application to update the source's rank and
' raises KeyWordsChanged.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' Note that this control keeps a working set of keywords for the selected news source.
''' Note that keywords are handled differently as we need to make sure
''' keywords are not empty
''' </summary>
Public NotInheritable Class NewsPlus_KeywordBuilder
    Implements ILayout, IDisposable
    Private m_CollectionViewSource As New CollectionViewSource()

    ''' <summary>
    ''' Lives as long as the control. Its Keywords collection is the grid's item source, so this
    ''' field is only cleared in Dispose and never reassigned.
    ''' </summary>
    Private m_Workingset As New NewsSource
    ''' <summary>
    ''' Set to Nothing for News navigation or when the GUID lookup finds nothing, which makes every
    ''' save path do nothing.
    ''' </summary>
    Private m_Source As New NewsSource

    Public Event KeyWordsChanged()
    Public Sub New()
        InitializeComponent()
        DataGrid1.AutoGenerateColumns = True
        DataGrid1.HeadersVisibility = DataGridHeadersVisibility.Column
        m_CollectionViewSource.Source = m_Workingset.Keywords
        DataGrid1.ItemsSource = m_CollectionViewSource.View
    End Sub
    ''' <summary>
    ''' Replaces the contents of t with copies of each keyword in s, so the two lists never share
    ''' KeyWord instances. For example, s with 3 items and t with 5 leaves t with 3 copies. If
    ''' either list is Nothing, t is left untouched.
    ''' </summary>
    Public Sub SaveKeywords(ByVal s As System.Collections.ObjectModel.ObservableCollection(Of KeyWord),
                            ByVal t As System.Collections.ObjectModel.ObservableCollection(Of KeyWord))

        If (t Is Nothing = False) And (s Is Nothing = False) Then
            t.Clear()
            For Each k As KeyWord In s
                t.Add(CType(k.Copy, KeyWord))
            Next
        End If
    End Sub
    Public Sub ContextChange(e As NewsSourceNavigation)
        ' Must run before m_Source is cleared, or pending edits to the previous source would be
        ' lost.
        SaveKeywords()
        m_Source = Nothing
        m_Workingset.Keywords.Clear()
        DataContext = e
        Select Case e.NavigationType
            Case NewsSourceNavigation.EnumType.News

                StackControls.Visibility = Visibility.Collapsed
            Case NewsSourceNavigation.EnumType.Search, NewsSourceNavigation.EnumType.Source
                StackControls.Visibility = Visibility.Visible
                m_Source = A.MasterHolder.GetMaster.Applications.News.GetByGUID(e.NewsSourceGUID)
                If (m_Source Is Nothing = False) Then
                    ' Empty keywords are removed from the stored source itself, so they are gone
                    ' from both lists after the copy.
                    m_Source.RemoveKeywordsThatAreEmpty()
                    m_Workingset.CopyFrom(m_Source)
                End If
        End Select
    End Sub

    Private Disposed As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Disposed = False Then
            If disposing Then
                m_Workingset = Nothing
                m_Source = Nothing
                DataGrid1.ItemsSource = Nothing
                m_CollectionViewSource.Source = Nothing
                m_CollectionViewSource = Nothing
            End If
        End If
        Disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub NewsPlus_KeywordBuilder_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        DataGrid1.Width = LayoutRoot.ActualWidth
        ' Math.Abs keeps the size non-negative because WPF rejects negative heights. For example,
        ' 300 - 40 gives 260.
        DataGrid1.Height = Math.Abs(LayoutRoot.ActualHeight - StackBtnConditons.ActualHeight)
        KeywordInstructions.Width = Math.Abs(LayoutRoot.ActualWidth - (ImageIcon.ActualWidth + (ImageIcon.Margin.Left * 2)))
    End Sub
    Private Sub btnAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        Dim k As New KeyWord
        ' Each list gets its own copy of the new keyword. Edits made in the grid reach the source
        ' only at the next ReadyForSave.
        m_Workingset.Keywords.Add(CType(k.Copy, KeyWord))
        If (m_Source Is Nothing = False) Then
            m_Source.Keywords.Add(CType(k.Copy, KeyWord))
        End If
    End Sub

    Private Sub btnRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRemove.Click
        If DataGrid1.SelectedItems.Count > 0 Then
            Try
                ' Keywords are marked first and removed in a second pass, so SelectedItems is not
                ' changed while it is being enumerated. Errors in either pass are ignored.
                For Each k As KeyWord In DataGrid1.SelectedItems.OfType(Of KeyWord)()
                    k.MarkForRemoval()
                Next
            Catch ex As Exception
            End Try
            Try
                ' ToList takes a snapshot before RemoveKeyWord changes Keywords. Only the working
                ' set changes here; the source catches up on the next save.
                m_Workingset.Keywords.Where(Function(x) x.MarkedForRemoval = True).ToList.ForEach(AddressOf RemoveKeyWord)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Load all the settings for this class
    ''' </summary>
    ''' <param name="e">Contains layout</param>
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout

    End Sub
    ''' <summary>
    ''' Save all the settings for this class
    ''' </summary>
    ''' <param name="e">Contains layout</param>
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout
        ' Nothing is written into e; saving the layout only flushes the keywords to the source.
        SaveKeywords()
    End Sub

    Private Sub SaveKeywords()
        If (m_Workingset Is Nothing = False) And (m_Source Is Nothing = False) Then
            SaveKeywords(m_Workingset.Keywords, m_Source.Keywords)
        End If
    End Sub
    ''' <summary>
    ''' Simple routine to tell things to save since the user directly changed it.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadyForSave()
        If (m_Workingset Is Nothing = False) And (m_Source Is Nothing = False) Then
            SaveKeywords()
            A.MasterHolder.GetMaster.Applications.News.UpdateRank(m_Source)
            RaiseEvent KeyWordsChanged()
        End If
    End Sub
    ''' <summary>
    ''' Both grid edit events funnel into ReadyForSave, so moving between cells or ending a row edit
    ''' saves the keywords and updates the rank.
    ''' </summary>
    Private Sub DataGrid1_CurrentCellChanged(sender As Object, e As System.EventArgs) Handles DataGrid1.CurrentCellChanged
        ReadyForSave()
    End Sub

    Private Sub DataGrid1_RowEditEnding(sender As Object, e As System.Windows.Controls.DataGridRowEditEndingEventArgs) Handles DataGrid1.RowEditEnding
        ReadyForSave()
    End Sub
    Private Sub DataGrid1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DataGrid1.SelectionChanged
        btnRemove.IsEnabled = (DataGrid1.SelectedItems.Count > 0)
    End Sub

    Public Sub Refresh()

    End Sub

    Private Sub RemoveKeyWord(ByVal k As KeyWord)
        m_Workingset.Keywords.Remove(k)
    End Sub
End Class
