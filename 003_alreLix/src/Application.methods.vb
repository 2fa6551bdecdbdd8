' Hooks WPF application events: startup clears the debug folder through DebugMessage, and
' exceptions escaping the dispatcher are dumped there instead of ending the process, with any
' failure of that dump swallowed.
Imports alreLix.Abstracts
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class Application
    Inherits System.Windows.Application

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException

        ' Set first, so the exception counts as handled whatever the dump below does.
        e.Handled = True

        Try
            DebugMessage.DumpDebugInformation(e.Exception, "Application_Dispatcher")
        Catch ex As Exception
        End Try

    End Sub


    Private Sub Application_Startup(ByVal sender As Object, _
                           ByVal e As StartupEventArgs) Handles Me.Startup
        DebugMessage.CleanDebugFolder()
    End Sub

End Class
