Imports System.ComponentModel
Imports garleDor.Interfaces
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Xml
Imports System.Xml.Linq
Imports A.MasterHolder

Partial Public NotInheritable Class gsTT_Watch_List

Implements ILayout, IDisposable, ISubscribe, IWindowsSetup
        ''' <summary>
        ''' This is set in InitializeTabs only if it is still Nothing, then copied to
        ''' WatchListView1.
        ''' </summary>
        Public Property ItemGUID() As String Implements ISubscribe.ItemGUID
    ''' <summary>
    ''' Detect the proper WindowSetup() values. Will be saved and sent to GS_App_Window SubClass at Startup. 
    ''' Commonly used for Properties such as: CanMinimize, CanMaximize, Title, CanMove, CanResize, SavesToLayout
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property WindowSetup() As Abstracts.WindowsSetup Implements Interfaces.IWindowsSetup.WindowSetup
        Get
            Dim wst As New garleDor.Abstracts.WindowsSetup
            With wst
                .Width = 300
                .Height = 300
                .MinHeight = 100
                .MinWidth = 300
                .CanResize = True
                .SavesToLayout = True
            End With
            Return wst
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' This method should be called so that you can add specific tabs that you wish to create when
        ' your control is initialized. Do not make any calls to the Notification Service here because
        ' the AddTabItem method has a call that prevents Notification during program initiation.
        InitializeTabs()

        ' Add code following InitializeComponent.
        ' If you require to run additional code 
    End Sub


    Private Sub InitializeTabs()
        If ItemGUID = Nothing Then
            ' This gives the watch list view an id to identify it as a sender or receiver of
            ' notifications.
            ItemGUID = System.Guid.NewGuid.ToString
        End If

        ' Set some visual properties of the control.


        WatchListView1.ItemGUID = ItemGUID

    End Sub
    ''' <summary>
    ''' Allows you to load the proper layout state from an XMLNode
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        ' All layout state is delegated to WatchListView1. The panel adds nothing of its own to e.
        WatchListView1.LoadLayout(e)
    End Sub
    ''' <summary>
    ''' Allows you to save the proper layout state to an XMLNode
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        ' The same element is written here and read back by LoadLayout, so both must stay
        ' delegated to the same view.
        WatchListView1.SaveLayout(e)
    End Sub
    Dim disposedValue As Boolean = False        ' To detect redundant calls

    Protected Sub Dispose(ByVal disposing As Boolean)
        If disposedValue = False Then
            If disposing Then
                ' The panel owns WatchListView1 and disposes it at most once, because
                ' disposedValue blocks repeats.
                WatchListView1.Dispose()
            End If
        End If
        ' This is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
