Imports InvestorTools
Imports System.Threading
Imports System.Globalization
Imports garleDor.UIApplication
Imports garleDor.Abstracts
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
        Handles Me.Closing
        ' Logoff runs before the master's ShutDown; the close itself is never cancelled here.
        LogOffUser()

        '' Stop all current clock processing. 
        A.MasterHolder.GetMaster.ShutDown()
    End Sub

    Public Sub New()

        ' initialize main window components
        InitializeComponent()

        '' Rename to current: alreLix.exe_hold  as alreLix.exe
        Try
            ' A pending startup update sits beside the executable as alreLix.exe_hold.
            ' It becomes both the .exe.bak backup and the live alreLix.exe, then is
            ' deleted. If a copy fails, the error is swallowed and the hold file stays for the
            ' next start.
            Dim strStartUpExeTemp As String = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Directory.FullName & "\alreLix.exe_hold"

            If System.IO.File.Exists(strStartUpExeTemp) Then
                '' Remove previous version if they exists.
                If System.IO.File.Exists(strStartUpExeTemp.Replace(".exe_hold", ".exe.bak")) Then
                    System.IO.File.Delete(strStartUpExeTemp.Replace(".exe_hold", ".exe.bak"))
                End If

                '' Ok backup!
                System.IO.File.Copy(strStartUpExeTemp, strStartUpExeTemp.Replace(".exe_hold", ".exe.bak"), True)
                System.IO.File.Copy(strStartUpExeTemp, strStartUpExeTemp.Replace(".exe_hold", ".exe"), True)
                System.IO.File.Delete(strStartUpExeTemp)

            End If
        Catch ex As Exception

        End Try

        '' Move a pending basic add-in into the add-ins folder.
        Try
            ' The add-in overwrites any existing copy, and the source is deleted only after
            ' the copy succeeds; the destination folder is created when missing (a build
            ' without the installer has none), a failed copy is ignored.
            Dim strIonDESBasicAddinSrc As String = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Directory.FullName & "\garleDor_Basic_Addin.isl.dll"
            Dim strIonDESBasicAddinDest As String = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Directory.FullName & "\Data\Common\StrategyCenter\Final\Addins\garleDor\garleDor_Basic_Addin.isl.dll"

            If System.IO.File.Exists(strIonDESBasicAddinSrc) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strIonDESBasicAddinDest))
                System.IO.File.Copy(strIonDESBasicAddinSrc, strIonDESBasicAddinDest, True)
                System.IO.File.Delete(strIonDESBasicAddinSrc)
            End If
        Catch
        End Try

        '' Prevent second instance of this application
        Try
            ' The current process is in this list, so an upper bound above 0 means a second
            ' process has the same name. The match is by name only, across the whole machine.
            If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
                MessageBox.Show("garleDor is already running on this computer.")
                End
            End If

        Catch ex As Exception
        End Try

        '' Hard force the system culture vars to en-US.
        Try
            '' Force current culture to en-US
            Dim USculture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
            ' Only this thread's cultures change; other threads keep their own.
            System.Threading.Thread.CurrentThread.CurrentCulture = USculture
            System.Threading.Thread.CurrentThread.CurrentUICulture = USculture

        Catch ex As System.Exception
        End Try 'Forcing culture to en-US

    End Sub

    ''' <summary>
    ''' Only one view is logged off: the platform view when present, otherwise the login view.
    ''' </summary>
    Public Sub LogOffUser()
        '' Terminate current login instance.
        If PlatformUI IsNot Nothing Then
            PlatformUI.LogOffANdUnlockSession()
        Else
            If LoginUI IsNot Nothing Then
                LoginUI.LogOffANdUnlockSession()
            End If
        End If
    End Sub

    Private WithEvents PlatformUI As MainUI
    Private WithEvents LoginUI As garleDorLogin

    ''' <summary>
    ''' The platform view is created first, then the login view is removed and disposed. The new
    ''' view is added to LayoutRoot before Login runs, so it is in the visual tree when the
    ''' session starts.
    ''' </summary>
    Private Sub LoginUI_OnLogin(ByVal LoginInfo As garleDor.Abstracts.LoginInfo) Handles LoginUI.OnLogin
        PlatformUI = New MainUI

        ' Logout from login ui
        BeforeLogin()
        If LoginUI IsNot Nothing Then
            LoginUI.Dispose()
        End If
        LoginUI = Nothing

        ' execute login on platform ui
        LayoutRoot.Children.Add(PlatformUI)

        ' Logged-In
        AfterLogin()
        PlatformUI.Login(LoginInfo)
        LoggedIn()
    End Sub

    Private Sub LoggedIn()

    End Sub

    ''' <summary>
    ''' Pre system login processing. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BeforeLogin()
        LayoutRoot.Children.Clear()

    End Sub

    Private Sub AfterLogin()
    End Sub

    Private Sub LogOffPlatform()
        If PlatformUI IsNot Nothing Then
            PlatformUI.Dispose()
            PlatformUI = Nothing
        End If

    End Sub

    Private Sub InitializeLoginUI()
        ' Remove the platform ui
        If PlatformUI IsNot Nothing Then
            PlatformUI.Dispose()
            PlatformUI = Nothing
        End If

        LoginUI = New garleDorLogin

        ' show the login ui
        BeforeLogin()
        LayoutRoot.Children.Add(LoginUI)
        AfterLogin()
    End Sub

    Private Sub LayoutRoot_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) _
        Handles LayoutRoot.SizeChanged
        Try
            If LayoutRoot.Children.Count > 0 Then
                ' Only the first child is resized, and it must be a UserControl; any other
                ' element makes the cast throw, which is ignored.
                Dim uc = CType(LayoutRoot.Children(0), UserControl)
                uc.Width = LayoutRoot.ActualWidth
                uc.Height = LayoutRoot.ActualHeight
                uc = Nothing
            End If
        Catch ex As System.Exception
        End Try
    End Sub


    Private Sub AppHost_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles Me.Loaded
        '' Hard override. Can be issue with standard code. 
        InitializeLoginUI()
    End Sub

    Private Sub AppHost_MouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
        Handles Me.MouseRightButtonDown
        e.Handled = True
    End Sub

    Private Sub PlatformUI_OnLogOut(ByVal LogOutReason As garleDor.Core.UIApplication.EnumLogOutReason) Handles PlatformUI.OnLogOut
        ' Afterwards PlatformUI is Nothing, so a later LogOffUser falls back to LoginUI.
        LogOffPlatform()
    End Sub
End Class
