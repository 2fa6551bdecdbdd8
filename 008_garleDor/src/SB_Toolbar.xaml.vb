' Toolbar control that turns mouse presses on its range panels and item buttons into calls on the
' shared SentimentBuilderApplication, and mirrors that application's events back into the view. A
' pivot-date event sets the title text, and a view-range event moves the gold highlight to the
' matching panel. Init does nothing, so SentimentApp must be assigned from outside before any
' panel is pressed.
Imports System.Windows.Input

''' <summary>
''' Interaktionslogik für SB_Toolbar.xaml
''' </summary>
Public NotInheritable Class SB_Toolbar : Implements IDisposable

    ''' <summary>
    ''' Being WithEvents, assigning this field attaches the Handles subscriptions below, and setting
    ''' it to Nothing in Dispose detaches them again.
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
                SentimentApp = Nothing
            End If

            ' Nicht verwaltete freizugebende Ressourcen (nicht verwaltete Objekte) freigeben und unten den Finalizer überschreiben.
            ' Große Felder auf NULL festlegen.
        End If
        ' Set even on a repeated call, so a second Dispose skips the cleanup block.
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster korrekt zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie den Bereinigungscode in Dispose(disposing As Boolean) oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The press only asks for a new range; the panel highlight is changed in the
    ''' OnViewRangeChanged handler, not here.
    ''' </summary>
    Private Sub btnDay_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnDay.MouseDown
        SentimentApp.SetViewRange(Abstracts.SentimentEvent.EnumDateView.Day)
    End Sub

    Private Sub btnMonth_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnMonth.MouseDown
        SentimentApp.SetViewRange(Abstracts.SentimentEvent.EnumDateView.Month)
    End Sub

    Private Sub btnToday_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnToday.MouseDown
        SentimentApp.SetViewRange(Abstracts.SentimentEvent.EnumDateView.Today)
    End Sub

    Private Sub btnWeek_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnWeek.MouseDown
        SentimentApp.SetViewRange(Abstracts.SentimentEvent.EnumDateView.Week)
    End Sub

    Private Sub btnYear_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnYear.MouseDown
        SentimentApp.SetViewRange(Abstracts.SentimentEvent.EnumDateView.Year)
    End Sub

    Private Sub AddNewItem_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles AddNewItem.MouseDown
        SentimentApp.AddNewEvent()
    End Sub

    Private Sub DeleteSeleted_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles DeleteSeleted.MouseDown
        SentimentApp.DeleteSeleted()
    End Sub

    Public Sub Init()
    End Sub

    Private Sub SentimentApp_OnSelectPivotDateChanged(dt As DateTime) Handles SentimentApp.OnSelectPivotDateChanged
        ' Format "D" is the long date pattern of the current culture, so the title text depends on
        ' the user's locale.
        TitleRange.Content = dt.ToString("D")
    End Sub


    Private Sub SentimentApp_OnViewRangeChanged(view As Abstracts.SentimentEvent.EnumDateView) Handles SentimentApp.OnViewRangeChanged
        ' Clearing every panel first leaves exactly one highlighted for the five listed values; a
        ' value matching no Case leaves none highlighted.
        DeselectAllView()
        Select Case view
            Case Abstracts.SentimentEvent.EnumDateView.Day
                SelectView(btnDay)
            Case Abstracts.SentimentEvent.EnumDateView.Month
                SelectView(btnMonth)
            Case Abstracts.SentimentEvent.EnumDateView.Today
                SelectView(btnToday)
            Case Abstracts.SentimentEvent.EnumDateView.Week
                SelectView(btnWeek)
            Case Abstracts.SentimentEvent.EnumDateView.Year
                SelectView(btnYear)
        End Select
    End Sub

    Private Sub DeselectAllView()
        DeselectView(btnYear)
        DeselectView(btnMonth)
        DeselectView(btnDay)
        DeselectView(btnWeek)
        DeselectView(btnToday)
    End Sub

    Private Sub DeselectView(panel As Windows.Controls.StackPanel)
        ' A Nothing background removes the highlight set by SelectView.
        panel.Background = Nothing
    End Sub

    Private Sub SelectView(panel As Windows.Controls.StackPanel)
        ' A new gold brush is created for each selection rather than shared.
        panel.Background = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Gold)
    End Sub

End Class
