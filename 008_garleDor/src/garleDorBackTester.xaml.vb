' Analysis window that hosts a backtesting workspace inside LayoutRoot. AddinInfo builds its
' identity record once and caches it, and StartUpUI clears the layout and loads a workspace with
' no file path. One BT_Workspace instance is created lazily and reused, so a rebuild only reloads
' and re-adds it; Dispose empties the layout and disposes the workspace.
Partial Public NotInheritable Class garleDorBackTester
    Inherits AddIn.AddInAnalysisWindow
    Private _addinInfo As AddIn.AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As AddIn.AddinClassInfo
        Get
            ' Built on first access and cached, so every caller gets the same instance and GUID.
            If _addinInfo Is Nothing Then
                _addinInfo = New AddIn.AddinClassInfo
                With _addinInfo
                    .UniqueGUID = "29b8aedc-8965-4c52-a40e-a8a5d56ea33d"
                    .Title = "Backtesting Analysis"
                    .AddinType = AddIn.AddinClassInfo.EnumAddinType.Analysis_Window
                End With
            End If
            Return _addinInfo
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As System.Windows.Media.ImageSource
        Get
            Return CType(New System.Windows.Media.ImageSourceConverter().ConvertFromString("pack://application:,,,/Resources/Graphics/BackTest_48.png"), System.Windows.Media.ImageSource)
        End Get
    End Property
    Private WithEvents _WorkSpace As BT_Workspace
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub ClearWorkSpace()
        Me.LayoutRoot.Children.Clear()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If Not IsDisposed() Then
            ClearWorkSpace()
            If _WorkSpace IsNot Nothing Then _WorkSpace.Dispose() : _WorkSpace = Nothing
        End If
    End Sub

    Private Sub BuildLayout()
        ClearWorkSpace() 'probably not necessary
        BuildNewWorkSpace()
    End Sub

    Public Overrides Sub StartUpUI()
        BuildLayout()
    End Sub

    Private Sub BuildNewWorkSpace()
        BuildNewWorkSpace(Nothing)
    End Sub

    Private Sub BuildNewWorkSpace(sFilePath As String)
        ClearWorkSpace()
        ' Only the first build creates the workspace; clearing LayoutRoot beforehand matters
        ' because WPF rejects adding an element that is already a child of the panel.
        If _WorkSpace Is Nothing Then _WorkSpace = New BT_Workspace()

        _WorkSpace.LoadFile(sFilePath)

        Me.LayoutRoot.Children.Add(_WorkSpace)
    End Sub

End Class
