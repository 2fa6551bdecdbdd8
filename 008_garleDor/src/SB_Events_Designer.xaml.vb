Imports System.Collections.ObjectModel
Imports System.Windows.Data

''' <summary>
''' Interaktionslogik für SB_Events_Designer.xaml
''' </summary>
Public NotInheritable Class SB_Events_Designer : Implements IDisposable

    ''' <summary>
    ''' WithEvents: the select and remove handlers run only while a non-null application is
    ''' assigned.
    ''' </summary>
    Friend WithEvents SentimentApp As Core.SentimentBuilderApplication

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
                    mEvents.Clear()
                    mCVS_Data.Source = Nothing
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

    Public Sub Init()

    End Sub

    ''' <summary>
    ''' Each category is held at most once. The Contains checks below reload events only when the
    ''' selection really changes.
    ''' </summary>
    Private mSelectedCat As New List(Of Abstracts.SentimentCategory)
    Private mEvents As New ObservableCollection(Of Abstracts.SentimentEvent)
    Private mCVS_Data As New CollectionViewSource

    ''' <summary>
    ''' Removing a category that was never selected does nothing and skips the reload.
    ''' </summary>
    Private Sub SentimentApp_OnRemoveSelectedCategory(cat As Abstracts.SentimentCategory) Handles SentimentApp.OnRemoveSelectedCategory
        If mSelectedCat.Contains(cat) Then
            mSelectedCat.Remove(cat)
            LoadEvents()
        End If
    End Sub

    Private Sub SentimentApp_OnSelectCategory(cat As Abstracts.SentimentCategory) Handles SentimentApp.OnSelectCategory
        If Not mSelectedCat.Contains(cat) Then
            mSelectedCat.Add(cat)
            LoadEvents()
        End If
    End Sub

    Private Sub LoadEvents()
        ' The whole current selection is passed, which is an empty list once the last category is
        ' removed.
        Dim l = SentimentApp.LoadEvents(mSelectedCat)
    End Sub

End Class
