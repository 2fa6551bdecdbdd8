' A button that either raises OnConfigure directly or opens a drop-down menu. Which one happens
' depends on whether the TriggerMenu property has been read, because that first read creates the
' menu. A plain click sends the default Configure command with no Argument. A menu item click
' sends MenuTagValue with the item's Tag text. Dispose releases the menu, after which clicks raise
' OnConfigure again.
Imports garleDor.Core
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Font
Imports System.Windows.Threading
Imports System.Threading.Tasks.Task
Imports System.Windows.Interop
Public NotInheritable Class ConfigurationHelperButton
    Implements IDisposable

    '--OnConfigure event handler
    Public Delegate Sub OnConfigureEventHandler(e As ConfigurationHelperButtonArguments)
    Public Event OnConfigure As OnConfigureEventHandler
    ''' <summary>
    ''' Exceptions from subscribers are swallowed here. A throwing handler also stops any
    ''' subscribers after it from being called.
    ''' </summary>
    Private Sub OnConfigure1(args As ConfigurationHelperButtonArguments)
        Try
            RaiseEvent OnConfigure(args)
        Catch ex As Exception
        End Try
    End Sub

    Private WithEvents _TriggerMenu As MenuExtended
    ''' <summary>
    ''' Created lazily on first read. That read is what switches btncon_Click from raising
    ''' OnConfigure to opening the menu.
    ''' </summary>
    ReadOnly Property TriggerMenu() As MenuExtended
        Get
            If _TriggerMenu Is Nothing Then _TriggerMenu = New MenuExtended
            Return _TriggerMenu
        End Get
    End Property

    Private Sub TriggerMenu_OnItemClick(sender As Object, e As RoutedEventArgs) Handles _TriggerMenu.OnItemClick
        Dim bcE As New ConfigurationHelperButtonArguments
        Try
            ' An item with a Nothing Tag leaves Argument Nothing. A sender that is not a
            ' MenuItemExtended is caught, and the event still fires without an Argument.
            If (CType(sender, MenuItemExtended).Tag IsNot Nothing) Then
                bcE.Argument = CType(sender, MenuItemExtended).Tag.ToString
            End If
        Catch
        End Try
        bcE.Command = ConfigurationHelperButtonArguments.EnumConfigurationHelperCommand.MenuTagValue
        OnConfigure1(bcE)
    End Sub
    Property ToolTipTitle As String
        Get
            Return CStr(ToolTip1.Content)
        End Get
        Set(value As String)
            ToolTip1.Content = value
        End Set
    End Property
#Region "  IDisposable Support  "

    Private disposedValue As Boolean

    Protected Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _TriggerMenu IsNot Nothing Then
                    _TriggerMenu.Dispose()
                    _TriggerMenu = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    Private Sub btncon_Click(sender As Object, e As RoutedEventArgs) Handles btncon.Click
        ' Marking the click handled keeps it from bubbling to parent elements.
        e.Handled = True
        If (_TriggerMenu Is Nothing) Then
            OnConfigure1(New ConfigurationHelperButtonArguments)
        Else
            ' The menu is anchored to the clicked element before it opens.
            If TriggerMenu.PlacementTarget IsNot sender Then
                TriggerMenu.PlacementTarget = CType(sender, UIElement)
            End If
            TriggerMenu.IsOpen = True
        End If
    End Sub
    Private Sub btncon_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btncon.MouseDown
        e.Handled = True
    End Sub
    Private Sub btncon_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles btncon.MouseLeftButtonDown

    End Sub
End Class

Public NotInheritable Class ConfigurationHelperButtonArguments
    Public Enum EnumConfigurationHelperCommand
        Configure
        MenuTagValue
    End Enum
    ''' <summary>
    ''' Defaults to Configure, which is what a plain button click sends.
    ''' </summary>
    Friend Command As EnumConfigurationHelperCommand = EnumConfigurationHelperCommand.Configure
    Friend Argument As [String]
End Class
