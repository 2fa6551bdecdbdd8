Imports garleDor.Interfaces
Imports System.Xml.Linq
Imports System.Windows.Controls
Imports garleDor.Abstracts

Partial Public NotInheritable Class gsTT_Script
    Inherits UserControl
    Implements ILayout, ISubscribe, IWindowsSetup, IDisposable

#Region "ISubscribe"

    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

#End Region

#Region "IWindowsSetup"

    Public ReadOnly Property WindowSetup As WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New WindowsSetup With {.Width = 500, .Height = 500, .MinHeight = 150, .MinWidth = 150, .CanResize = True, .SavesToLayout = True, .Title = "garleDor Script"}
        End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New()


        ' required to initialize variables
        InitializeComponent()

        ' ensure an GUID has been created
        Initialize()

    End Sub
#End Region

#Region "Initialize"
    Private Sub Initialize()

        ' ensure a GUID is present

        If Me.ItemGUID = Nothing Then Me.ItemGUID = Guid.NewGuid.ToString

        ' set GUID for inner garleDor.ScriptingMainUI
        Me.ScriptingControl.ItemGUID = Me.ItemGUID

    End Sub
#End Region

#Region "Forward LoadLayout to internal scriptingmainui"
    Public Sub LoadLayout(ByVal e As XElement) Implements ILayout.LoadLayout

        ' The element is passed on unchanged, so the scripting control owns every attribute
        ' written to it.
        Me.ScriptingControl.LoadLayout(e)

    End Sub
#End Region

#Region "Forward SavelLayout tot internal scriptingmainui"
    Public Sub SaveLayout(ByVal e As XElement) Implements ILayout.SaveLayout

        Me.ScriptingControl.SaveLayout(e)

    End Sub
#End Region

#Region "Dispose"
    Dim _disposed As Boolean '                                       Dispose has been called
    Protected Sub Dispose(ByVal disposing As Boolean)

        ' if this component has already been disposed, or this is not a user initiated disposal, dont do it again..
        If _disposed Then Exit Sub

        ' if user initiated this disposal, then dispose all inner items too
        If disposing Then
            ' Dispose() always passes True, so the scripting control is disposed. The flag below
            ' makes repeat calls do nothing.
            Me.ScriptingControl.Dispose()
        End If

        ' flag this component as being disposed
        _disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
