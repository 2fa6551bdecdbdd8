' WPF control that creates a MasterApplication, takes its SentimentBuilder application, and hands
' that one instance to the toolbar, calendar view, events designer and category selector. The app
' is initialized before the children's Init calls run. ExitWorkspace disposes the children and the
' app, then raises OnExitWorkspace.
Imports System.Windows.Threading
Imports System.Speech
Imports System.Windows.Controls
Imports garleDor.Core

Public NotInheritable Class SB_Workspace
    Inherits UserControl
    Implements IDisposable

    Private WorkSpaceName As String

    Friend WithEvents _Master As MasterApplication

    Friend WithEvents _SentimentBuilderApp As SentimentBuilderApplication

    Public Event OnRun()

    Public Event OnStop()

    Public Event OnExitWorkspace()

    Private disposedValue As Boolean

    Public Sub New()

        _Master = New MasterApplication

        ' InitializeComponent creates the SB_* child controls, so it must run before they are
        ' assigned SentimentApp.
        Me.InitializeComponent()

        _SentimentBuilderApp = _Master.Applications.SentimentBuilder

        SB_Toolbar1.SentimentApp = _SentimentBuilderApp
        SB_CalendarView1.SentimentApp = _SentimentBuilderApp
        SB_Events_Designer1.SentimentApp = _SentimentBuilderApp

        ' Initializing the app before the children's Init calls means they start against an
        ' already initialized application.
        Initialize_Sentiment()

        SB_CategorySelector1.Init(_SentimentBuilderApp)

        SB_Events_Designer1.Init()

        SB_CalendarView1.Init()

        SB_Toolbar1.Init()

    End Sub

    Public Sub ExitWorkspace()
        ' Disposal happens first, so OnExitWorkspace handlers run after the children and the app
        ' are torn down.
        Me.Dispose()
        RaiseEvent OnExitWorkspace()
    End Sub


    Public Sub LoadFile(ByVal Path As String)

    End Sub

    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                Me.DataContext = Nothing

                SB_Toolbar1.Dispose()
                SB_CalendarView1.Dispose()
                SB_Events_Designer1.Dispose()
                SB_CategorySelector1.Dispose()

                _SentimentBuilderApp.Dispose()
                _SentimentBuilderApp = Nothing
                _Master = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so any later Dispose(True) call skips
        ' cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Initialize_Sentiment()
        _SentimentBuilderApp.Initialize()
    End Sub

    Private Sub SentimentBuilderApp_OnInitialize() Handles _SentimentBuilderApp.OnInitialize

    End Sub

End Class
