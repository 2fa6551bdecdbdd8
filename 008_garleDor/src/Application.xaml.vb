' Handles application-wide startup and unhandled UI exceptions for the WPF application. On
' startup, any command-line arguments go first to a CommandHUB, whose result can end the process
' before any UI setup. After that, the debug folder is cleaned and process-wide defaults are
' overridden: apartment state, binding trace level, tooltip duration, element language and
' animation frame rate. Unhandled dispatcher exceptions are marked handled and dumped through
' DebugMessage, so the application keeps running.
Imports CommandLine
Imports garleDor.CommandLine.Common
Imports garleDor.Abstracts
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Application
    Inherits System.Windows.Application

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object,
                                                         ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) _
        Handles Me.DispatcherUnhandledException

        '' Assume sender is in FAULTED / Abort state
        e.Handled = True

        '' Dump this instance call process of description.
        Try
            ' Failures while dumping are swallowed, since an exception here would escape the
            ' handler itself.
            DebugMessage.DumpDebugInformation(e.Exception, "Application_Dispatcher")
        Catch
        End Try

    End Sub

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) _
        Handles Me.Startup

        '' Assign a command line processing facility.
        '' Then test the result that decides whether processing resumes.
        Dim commandLineProcessor As CommandHUB
        Dim commandLineResult As CommandLineResult

        ' With no arguments the hub is never created and startup goes straight to the UI defaults.
        If e.Args.Length > 0 Then
            commandLineProcessor = New CommandHUB
            commandLineResult = commandLineProcessor.Process(e.Args)
            Select Case commandLineResult.ProcessingBehavior
                ' End stops the process at once, skipping the rest of startup and the main window.
                Case CommandHUB.EnumProcessingBehavior.End_Program
                    End
                ' This behavior, like any value not listed, falls through to the rest of startup.
                Case CommandHUB.EnumProcessingBehavior.Continue_Program_UI
            End Select
            commandLineResult = Nothing
            commandLineProcessor = Nothing
        End If

        DebugMessage.CleanDebugFolder()

        '' Set startup aparment to MTA
        Application.Current.Dispatcher.Thread.TrySetApartmentState(System.Threading.ApartmentState.MTA)

        '' Disable this feature
        System.Diagnostics.PresentationTraceSources.DataBindingSource.Switch.Level = SourceLevels.Off

        ' set duration to Int32.MaxValue (due 5 minutes, too short)
        ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(ToolTip), New FrameworkPropertyMetadata(Int32.MaxValue))

        ' set also tooltips at Image elements
        ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(Image), New FrameworkPropertyMetadata(Int32.MaxValue))

        '' Force dataTemplate components (ContentPresenter) to use US (yyyy-MM-dd)
        Try
            ' OverrideMetadata can throw, for example when the same type's metadata is overridden
            ' twice, so a failure is logged rather than stopping startup.
            FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New  _
                 FrameworkPropertyMetadata(Markup.XmlLanguage.GetLanguage("en-US")))

        Catch ex As System.Exception
            DebugMessage.DumpDebugInformation(ex, "LanguageProperty_Override")
        End Try

        Try
            ' Lowers the default animation frame rate to 10 per second; any failure is ignored.
            Media.Animation.Timeline.DesiredFrameRateProperty.OverrideMetadata(GetType(Media.Animation.Timeline), New FrameworkPropertyMetadata(10))

        Catch ex As System.Exception

        End Try

    End Sub

    Private Sub Application_SessionEnding(ByVal sender As Object, ByVal e As System.Windows.SessionEndingCancelEventArgs) _
        Handles Me.SessionEnding

    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo for the executing assembly instead of caching one.
    ''' </summary>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
