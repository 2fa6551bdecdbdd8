Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports gsFINDAT.MarketData

''' <summary>
''' Interaktionslogik für SB_CategorySelector.xaml
''' </summary>
Public NotInheritable Class SB_CategorySelector : Implements IDisposable

    ''' <summary>
    ''' WithEvents: the handlers attach only when Init assigns the application, and detach again
    ''' when Dispose sets it to Nothing.
    ''' </summary>
    Private WithEvents SentimentApp As Core.SentimentBuilderApplication
    Private mSelectedCategory As Abstracts.SentimentCategory
    Public Sub New()
        InitializeComponent()
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Andere verwaltete Objekte löschen (andere verwaltete Objekte, die mit einer Dispose()-Methode verfügen).
                mOurView.Clear()
                ' Detaches the control and the view source so neither still refers to the dropped
                ' collection.
                SentimenCatItems.ItemsSource = Nothing
                mCVS_Data.Source = Nothing
                mOurView = Nothing
                SentimentApp = Nothing
            End If

            ' Nicht verwaltete freizugebende Ressourcen (nicht verwaltete Objekte) freigeben und unten den Finalizer überschreiben.
            ' Große Felder auf NULL festlegen.
        End If
        Me.disposedValue = True
    End Sub
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster korrekt zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie den Bereinigungscode in Dispose(disposing As Boolean) oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub OnItem_MouseMove(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub OnItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub OnItem_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' The late-bound DataContext of the clicked element must be a SentimentCategory, or CType
        ' throws.
        Dim c = CType(sender.datacontext, Abstracts.SentimentCategory)
        mSelectedCategory = c
        SentimentApp.SelectCategory(c)
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles BtnAdd.Click
        SentimentApp.AddNewCategory()
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As RoutedEventArgs) Handles BtnRemove.Click
        SentimentApp.RemoveSelectedCategory(mSelectedCategory)
    End Sub

    Private Sub SentimentApp_OnAddNewCategory(cat As Abstracts.SentimentCategory) Handles SentimentApp.OnAddNewCategory
        ' New categories appear through the application's event rather than from BtnAdd directly,
        ' so additions raised elsewhere show here too.
        mOurView.Add(cat)
    End Sub

    Private mOurView As New ObjectModel.ObservableCollection(Of Abstracts.SentimentCategory)
    Private mCVS_Data As New CollectionViewSource


    ''' <summary>
    ''' Must run before any click, since every handler uses SentimentApp. A second call appends all
    ''' loaded categories again.
    ''' </summary>
    Public Sub Init(e As Core.SentimentBuilderApplication)
        SentimentApp = e


        Dim l = SentimentApp.LoadCategories()
        For Each itm In l
            mOurView.Add(itm)
        Next
        l = Nothing

        ' Binding happens only once. The ItemsControl follows the view of mOurView, so later Add
        ' calls show without rebinding.
        If mCVS_Data.Source Is Nothing Then
            mCVS_Data.Source = mOurView
            SentimenCatItems.ItemsSource = mCVS_Data.View
        End If

    End Sub


End Class
