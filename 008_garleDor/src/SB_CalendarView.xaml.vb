Imports gsFINDAT.MarketData

''' <summary>
''' Interaktionslogik für SB_CalendarView.xaml
''' </summary>
Public NotInheritable Class SB_CalendarView : Implements IDisposable


    ''' <summary>
    ''' The handler below calls SentimentApp without checking it, so it must be assigned before the
    ''' user can pick a date.
    ''' </summary>
    Friend WithEvents SentimentApp As Core.SentimentBuilderApplication
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub Init()

    End Sub


    Private Sub Calendar1_SelectedDatesChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Calendar1.SelectedDatesChanged
        ' SelectedDate is empty when the selection is cleared, so the app only gets a pivot date
        ' when one is actually chosen.
        If Calendar1.SelectedDate.HasValue Then SentimentApp.SelectPivotDate(Calendar1.SelectedDate.Value)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Andere verwaltete Objekte löschen (andere verwaltete Objekte, die mit einer Dispose()-Methode verfügen).
                    SentimentApp = Nothing
            End If

            ' Nicht verwaltete freizugebende Ressourcen (nicht verwaltete Objekte) freigeben und unten den Finalizer überschreiben.
            ' Große Felder auf NULL festlegen.
        End If
        ' This is set even on the first call, so any further Dispose call skips the cleanup.
        Me.disposedValue = True
    End Sub
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster korrekt zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie den Bereinigungscode in Dispose(disposing As Boolean) oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
