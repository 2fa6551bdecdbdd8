' A Windows Forms window forwards its picture box's click, double-click, mouse and paint events to
' the surface of a ChartPatternApplication, and its buttons call the application's new, load,
' save, save-as and overlay operations. Events from the application and its pattern refresh the
' picture box, set its overlay image location, or show the pattern's Addin in the property grid. A
' drawing-mode list is filled from the DrawTool enumeration, and changes to it are written back to
' the tool's mode. DrawTool holds that mode and a drawing flag.
Imports garleDor.Addin
Public NotInheritable Class garleDor_Blue_Print_Chart_Pattern_Builder


  ''' <summary>
  ''' Field initializers run in order, so App exists before the next line reads App.Pattern.
  ''' </summary>
  Private WithEvents App As New ChartPatternApplication
  ''' <summary>
  ''' Captured once from App.Pattern at construction; AfterNodeAdded is handled for the graph this
  ''' field holds.
  ''' </summary>
  Private WithEvents pattern As Graph = App.Pattern
  Public Property garleDor As garleDor.Addin.AddInConnection

#Region "Event Handlers of the image picture box"
  Private Sub PictureBox1_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox1.Click
    App.Surface.Click(e)
  End Sub

  Private Sub PictureBox1_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
    App.Surface.MouseMove(e)
  End Sub

  Private Sub PictureBox1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
    App.Surface.Paint(e)
  End Sub

  Private Sub PictureBox1_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
    App.Surface.MouseUp(e)
  End Sub

  Private Sub PictureBox1_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
    App.Surface.MouseDown(e)
  End Sub

#End Region

#Region "Buttons clicked"
  Private Sub btnLoad_Click(sender As System.Object, e As System.EventArgs) Handles btnLoad.Click
    App.LoadPattern()
  End Sub


  Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
    App.SavePattern()
  End Sub

  Private Sub AfterNodeAdded(N As Node) Handles pattern.AfterNodeAdded
    PictureBox1.Refresh()
  End Sub

  Private Sub btnNew_Click(sender As System.Object, e As System.EventArgs) Handles btnNew.Click
    App.NewPattern()
  End Sub

  Private Sub garleDor_Blue_Print_Chart_Pattern_Builder_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    ' Fills the mode list first, then shows the current pattern's Addin in the property grid.
    LoadModes()
    CheckGroup()
  End Sub

  Private Sub btnOveralay_Click(sender As System.Object, e As System.EventArgs) Handles btnOveralay.Click
    App.OveralayImage()

  End Sub

  Private Sub LoadModes()
    For Each DrawingMode As DrawTool.EnumDrawingMode In [Enum].GetValues(GetType(DrawTool.EnumDrawingMode))
      DrawingModeList.Items.Add(DrawingMode.ToString)
    Next
    ' Works because GetValues returns the values in numeric order, so each item's index equals its
    ' enum value: FreeForm is 1 and sits at index 1. Setting the index also raises
    ' SelectedIndexChanged, which writes the same mode back to the tool.
    DrawingModeList.SelectedIndex = App.Tool.Mode
  End Sub

  Private Sub DrawingModeList_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles DrawingModeList.SelectedIndexChanged
    App.Tool.Mode = DrawingModeList.SelectedIndex
  End Sub

  Private Sub PictureBox1_DoubleClick(sender As System.Object, e As System.EventArgs) Handles PictureBox1.DoubleClick
    App.Surface.DoubleClick(e)
  End Sub

  Private Sub App_OnLoadOverlatImage(s As String) Handles App.OnLoadOverlatImage
    PictureBox1.ImageLocation = s
  End Sub

  Private Sub App_OnNewPattern(Pattern As ChartPattern) Handles App.OnNewPattern
    CheckGroup()
  End Sub

  Private Sub App_OnPatternLoaded(Pattern As ChartPattern) Handles App.OnPatternLoaded
    CheckGroup()
  End Sub

  Private Sub App_OnUpdateSurface() Handles App.OnUpdateSurface
    PictureBox1.Refresh()
  End Sub

  Private Sub btnRemoveOverlayImage_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveOverlayImage.Click
    ' Only the picture box's image is cleared; the application is not called.
    PictureBox1.ImageLocation = Nothing
  End Sub

  Private Sub CheckGroup()
    ' Reads App.Pattern at call time, so after a new or loaded pattern the grid shows that
    ' pattern's Addin.
    PropertyGrid1.SelectedObject = App.Pattern.Addin
  End Sub

  Private Sub btnSaveAs_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveAs.Click
    App.SaveAs()
  End Sub
#End Region

End Class
''' <summary>
''' Holds the drawing mode chosen in the form's list and whether a drawing is in progress.
''' </summary>
Public NotInheritable Class DrawTool
  Private _Mode As EnumDrawingMode
  Private App As ChartPatternApplication
  Public Sub New(e As ChartPatternApplication)
    App = e
  End Sub
  Public Enum EnumDrawingMode
    Point_To_Point = 0
    FreeForm
  End Enum


  Public Property Mode As EnumDrawingMode
    Get
      Return _Mode
    End Get
    Set(value As EnumDrawingMode)
      _Mode = value
    End Set
  End Property

  Private _IsDrawing As Boolean

  Public ReadOnly Property IsDrawing As Boolean
    Get
      Return _IsDrawing
    End Get

  End Property

  ''' <summary>
  ''' Sets IsDrawing until EndDraw clears it; the mouse arguments are not read.
  ''' </summary>
  Public Sub Draw(e As System.Windows.Forms.MouseEventArgs)
    _IsDrawing = True
  End Sub

  Public Sub EndDraw(e As System.Windows.Forms.MouseEventArgs)
    _IsDrawing = False
  End Sub

End Class
