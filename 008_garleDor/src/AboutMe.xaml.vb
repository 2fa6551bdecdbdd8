' A WPF window that shows a short table of application facts and can launch the system information
' tool. The constructor walks a fixed list of labels, and each label goes through AddStackItem,
' which picks a value source and appends a name/value row to StackPanel1 in list order. After the
' rows are built, the constructor raises the dialog-open UI event. The System Info button asks
' GetMsinfo32Path for an existing executable and only then hands the path to OpenExe.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports A.MasterHolder
Imports System.Reflection
Imports Microsoft.Win32
Imports System.IO

Partial Public NotInheritable Class AboutMe
    Inherits System.Windows.Window
    Implements IDisposable

    Public Sub New()
        InitializeComponent()

        Dim strArray As New List(Of String)
        ' The order of this array is the order the rows appear on screen, since each label is
        ' appended as it is handled.
        strArray.AddRange(New String() {"Version", "License", "Description", "Copyright", "Broker"})
        strArray.ForEach(AddressOf AddStackItem)
        strArray = Nothing

        GetMaster.Applications.UI.ExecuteUIEvent(Core.UIApplication.EnumUIEvent.On_DialogOpen)
    End Sub

    Private Function GetVersionInfo() As String
        Return Assembly.GetExecutingAssembly().FullName.Split(New Char() {","c})(1).Split(New Char() {"="c})(1)
    End Function

    Private Function GetAssemblyDescription() As String
        Try
            ' Indexing (0) throws when the assembly has no description attribute, and the Catch
            ' turns that into an empty string.
            Return DirectCast(Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)(0), AssemblyDescriptionAttribute).Description
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function GetAssemblyVersion() As String
        Try
            ' Reports the runtime version from System.Environment, not this assembly's version.
            Return System.Environment.Version.ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function GetAssemblyCopyright() As String
        Try
            Return DirectCast(Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)(0), AssemblyCopyrightAttribute).Copyright
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function GetAssemblyTitle() As String
        Try
            Return DirectCast(Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), False)(0), AssemblyTitleAttribute).Title
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Function GetLicenseTitle() As String
        Try
            ' Any failure reading the license title yields an empty row value instead of an
            ' exception.
            Return GetMaster.Applications.LIC.LicenseTitle
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Sub AddStackItem(ByVal itemName As String)
        Dim strVal As String = Nothing
        ' A label with no matching case leaves strVal as Nothing, so its row shows the label with
        ' an empty value.
        Select Case itemName
            Case "Version"
                strVal = GetVersionInfo()
            Case "Title"
                strVal = GetAssemblyTitle()
            Case "License"
                strVal = GetLicenseTitle()
            Case "Description"
                strVal = GetAssemblyDescription()
            Case "Copyright"
                strVal = GetAssemblyCopyright()
            Case "Silverlight"
                strVal = GetAssemblyVersion()
            Case "Broker"
                ' The cast needs PrimaryProvider to be a Provider.ProviderBase, and there is no
                ' Try around it, unlike the other value sources.
                strVal = DirectCast(GetMaster.PrimaryProvider, Provider.ProviderBase).AddinInfo.Title
            Case Else
        End Select
        Dim itemStack As New StackPanel
        Dim NameTB As New TextBlock
        Dim ValueTB As New TextBlock
        With itemStack
            .Margin = New Thickness(4)
            .Orientation = Orientation.Horizontal
        End With

        With NameTB
            .Text = itemName
            .Padding = New Thickness(4)
            .HorizontalAlignment = Windows.HorizontalAlignment.Left
            ' The fixed 100-wide name column and 250-wide wrapping value column keep the rows
            ' aligned. Long values such as descriptions grow downward instead of widening the
            ' window.
            .Width = 100
            .VerticalAlignment = Windows.VerticalAlignment.Top
        End With

        With ValueTB
            .Text = strVal
            .Width = 250
            .HorizontalAlignment = Windows.HorizontalAlignment.Left
            .TextAlignment = Windows.TextAlignment.Left
            .TextWrapping = TextWrapping.Wrap
            .VerticalAlignment = Windows.VerticalAlignment.Top
        End With
        itemStack.Children.Add(NameTB)
        itemStack.Children.Add(ValueTB)
        Me.StackPanel1.Children.Add(itemStack)
    End Sub

    ''' <summary>
    ''' Returns True only when a resolved path points to an existing file. strPath is always reset
    ''' first, so callers get an empty string when no registry value is found.
    ''' </summary>
    Public Function GetMsinfo32Path(ByRef strPath As String) As Boolean
        Dim boolSuccess As Boolean
        Dim objValue As Object = Nothing
        Dim rkReg As RegistryKey = Registry.LocalMachine

        strPath = String.Empty

        If Not rkReg Is Nothing Then
            rkReg = rkReg.OpenSubKey("Software\Microsoft\Shared Tools\MSInfo")

            If Not rkReg Is Nothing Then
                ' Under this key, Path holds the full executable path. The fallback key below
                ' holds only a folder, which is why "MSInfo32.exe" is appended there.
                objValue = rkReg.GetValue("Path")
                rkReg.Close()
            End If

            If objValue Is Nothing Then
                rkReg = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Shared Tools Location")

                If Not rkReg Is Nothing Then
                    objValue = rkReg.GetValue("MSInfo")
                    rkReg.Close()

                    If Not objValue Is Nothing Then
                        strPath = Path.Combine(objValue.ToString(), "MSInfo32.exe")
                    End If
                End If
            Else
                strPath = objValue.ToString()
            End If

            Try
                ' When neither key yields a value, strPath is empty, and FileInfo throws
                ' ArgumentException for it. That is caught here and returned as False.
                Dim fiInfo As New FileInfo(strPath)
                boolSuccess = fiInfo.Exists()
            Catch ex As ArgumentException
                strPath = String.Empty
                Return False
            End Try
        Else
            Return False
        End If

        Return boolSuccess
    End Function

    Private Sub OpenExe(ByVal exePath As String)
        Try
            System.Diagnostics.Process.Start(exePath)
        Catch ex As System.ComponentModel.Win32Exception
            ' Only start failures reported as Win32Exception are shown to the user; other
            ' exceptions pass to the caller.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSystemInfo_Click(sender As Object, e As RoutedEventArgs) Handles btnSystemInfo.Click
        Dim strPath As String = String.Empty

        If GetMsinfo32Path(strPath) Then
            OpenExe(strPath)
        End If
    End Sub


#Region "IDisposable Members"
    Private disposed As Boolean

    ''' <summary>
    ''' Only records that disposal happened; no resources are released here.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If
        End If
        disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
