' Shows the files in the workspace layout folder as clickable items and passes clicks on to the
' owner. ListLayouts sets the folder and pattern, and ListFiles clears the panel and adds one item
' per file through ItemFromFile. A left click on an item re-raises OnMenuItem_Clicked with that
' item as sender. ClearList detaches the handlers and disposes the items, and Dispose runs it
' once.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives

Public NotInheritable Class FilesList
    Implements IDisposable

    Public Event OnMenuItem_Clicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    Friend Class ClsListFilesParameters
        Friend Path As String
        Public Property PathPattern As String
    End Class

    Public Sub New()
        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Friend Sub ListLayouts()

        Dim lListFilesParameters As New ClsListFilesParameters
        With lListFilesParameters
            .Path = Global.A.MasterHolder.GetMaster.Applications.IO.GetApplicationPathFolder(garleDor.Addin.AddInSystemInfoApplication.EnumSubDirectory.Workspaces_Layout)
            .PathPattern = "*.iwl"
        End With

        ListFiles(lListFilesParameters)
        lListFilesParameters = Nothing
    End Sub
    ''' <summary>
    ''' The title swaps underscores for spaces, so My_Layout.iwl shows as My Layout.iwl. Tag keeps
    ''' the full path for whoever handles the click.
    ''' </summary>
    Friend Function ItemFromFile(ByVal file As FileInfo) As MenuItemEx
        Dim item As New MenuItemEx
        Dim PackPath As String = "pack://application:,,,/Resources/Graphics/garleDor_Document_32.png"
        With item
            .ImageSource = New Windows.Media.ImageSourceConverter().ConvertFromString(PackPath)
            .Title = file.Name.Replace("_", " ")
            .Tag = file.FullName
            .Image.Width = 48
            .Image.Height = 48
        End With
        PackPath = Nothing
        AddHandler item.MouseLeftButtonDown, AddressOf MenuItem_Clicked
        Return item
    End Function

    Friend Sub ListFiles(ByVal myListFilesParameters As ClsListFilesParameters)

        ListView1.FlowDirection = Windows.FlowDirection.LeftToRight

        ' Clearing first keeps repeated listings from stacking items or handlers.
        ClearList()
        ' Directory.GetFiles throws if the folder does not exist; an empty folder leaves the panel
        ' empty.
        For Each f In Directory.GetFiles(myListFilesParameters.Path, myListFilesParameters.PathPattern)
            Dim item As MenuItemEx = ItemFromFile(New FileInfo(f))
            ListView1.Children.Add(item)
        Next

    End Sub
    Friend Sub ClearList()
        ' The loop casts every child to MenuItemEx, so the panel must hold only items made by
        ' ItemFromFile.
        For Each item As MenuItemEx In ListView1.Children
            RemoveHandler item.MouseLeftButtonDown, AddressOf MenuItem_Clicked
            item.Dispose()
        Next
        ListView1.Children.Clear()
    End Sub
    Private Sub MenuItem_Clicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' sender is the clicked item, whose Tag holds the file's full path.
        RaiseEvent OnMenuItem_Clicked(sender, e)

    End Sub
    Dim disposedValue As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose of other managed resources.
                ClearList()
            End If

            ' Release unmanaged resources.

            ' Explicitly set root references to Nothing
        End If
        ' Set even when disposing is False, so later calls skip the cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
