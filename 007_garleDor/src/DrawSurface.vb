' Turns mouse input from the owning ChartPatternApplication into drawing-tool calls and node
' additions on that form's Pattern. It also renders the pattern as blue segments with numbered
' orange-red labels. Each input handler ends by raising OnUpdateSurface so the form knows to
' repaint, but drawing only happens when the form passes its PaintEventArgs to Paint. MouseMove
' stores CurrentPoint, which Paint uses for the trailing segment in Point_To_Point mode. In
' FreeForm mode, MouseUp simplifies the finished stroke through Pattern.Process.
Imports System.Drawing
Imports System.Windows.Forms
Public NotInheritable Class DrawSurface
    ''' <summary>
    ''' Pen for every segment; it defaults to blue with width 3 and can be swapped through Pencil.
    ''' </summary>
    Private _Pencil As Pen
    ''' <summary>
    ''' Owning form; every handler reads its Tool and Pattern, so the constructor must receive a
    ''' live form.
    ''' </summary>
    Private ParentForm As ChartPatternApplication
    Public Sub New(ByVal e As ChartPatternApplication)
        Pencil = New Pen(New SolidBrush(Color.Blue), 3)
        ParentForm = e
    End Sub

    Public Event OnMouseMove(ByVal e As MouseEventArgs)
    Public Event OnClear()
    Public Event OnMouseDown(ByVal e As MouseEventArgs)
    Public Event OnUpdateSurface()

    Public Property Pencil() As Pen
        Get
            Return _Pencil
        End Get
        Set(ByVal value As Pen)
            _Pencil = value
        End Set
    End Property


    ''' <summary>
    ''' Empties the form's pattern first, which fires the pattern's NodesCleared, and only then
    ''' raises OnClear.
    ''' </summary>
    Public Sub Clear()
        ParentForm.Pattern.Clear()
        RaiseEvent OnClear()
    End Sub


    ' --- Draw Methods ---
    Public Sub MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' In Point_To_Point mode a left click adds a node at the cursor. In FreeForm mode,
        ' starting a stroke clears the surface first, and a right click ends drawing. OnMouseDown
        ' fires twice for left and right clicks, so handlers must tolerate repeats.
        If e.Button = MouseButtons.Left Then
            Select Case ParentForm.Tool.Mode
                Case DrawTool.EnumDrawingMode.Point_To_Point
                    ParentForm.Tool.Draw(e)
                    ' Each click appends one vertex stamped with the current time, so the node
                    ' order is the click order.
                    ParentForm.Pattern.AddNode(New Node(e.X, e.Y, Now))
                Case DrawTool.EnumDrawingMode.FreeForm

                    ' Only the first press of a FreeForm stroke wipes the previous pattern;
                    ' presses while a stroke is in progress change nothing here.
                    If Not ParentForm.Tool.IsDrawing Then

                        ParentForm.Surface.Clear()
                        ParentForm.Tool.Draw(e)
                    End If
            End Select
            RaiseEvent OnMouseDown(e)
        ElseIf e.Button = MouseButtons.Right Then
            ParentForm.Tool.EndDraw(e)
            RaiseEvent OnMouseDown(e)
        End If
        RaiseEvent OnMouseDown(e)
        UpdateSurface()
    End Sub
    Public Sub MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Select Case ParentForm.Tool.Mode
            Case DrawTool.EnumDrawingMode.FreeForm
                If ParentForm.Tool.IsDrawing Then
                    ParentForm.Tool.EndDraw(e)
                End If
                ' Process rebuilds angles and lengths with Finish on entry, so a second call can
                ' drop vertices that only became near-straight or close after the first call's
                ' removals.
                ParentForm.Pattern.Process()
                ParentForm.Pattern.Process()
        End Select
        UpdateSurface()
    End Sub
    ''' <summary>
    ''' Segment i-1→i is labelled i+1 and node 0 gets label 1 on its own, so labels count nodes from
    ''' 1; no segment is drawn from the last node back to the first.
    ''' </summary>
    Public Sub Paint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If ParentForm.Pattern Is Nothing = False Then
            If ParentForm.Pattern.Nodes.Count > 0 Then
                For i As Integer = 0 To ParentForm.Pattern.Nodes.Count - 1
                    If i >= 1 Then
                        DrawLine(e, ParentForm.Pattern.Nodes(i - 1), ParentForm.Pattern.Nodes(i), i + 1)
                    End If
                Next

                DrawPointTest(e, ParentForm.Pattern.Nodes(0), 1)
                If ParentForm.Tool.Mode = DrawTool.EnumDrawingMode.Point_To_Point Then
                    If ParentForm.Tool.IsDrawing Then
                        ' While a Point_To_Point shape is open, a trailing segment from the last
                        ' node to the cursor is drawn and labelled Count+1.
                        DrawLine(e, ParentForm.Pattern.Nodes.Last, CurrentPoint, ParentForm.Pattern.Nodes.Count + 1)
                    End If
                End If
            End If
        End If

    End Sub


    Public Property CurrentPoint As Node
    ''' <summary>
    ''' CurrentPoint is refreshed on every move. FreeForm adds a node per move event only while the
    ''' left button is held, so stroke density follows the mouse event rate.
    ''' </summary>
    Public Sub MouseMove(ByVal e As MouseEventArgs)
        CurrentPoint = New Node(e.X, e.Y, Now)

        Select Case ParentForm.Tool.Mode
            Case DrawTool.EnumDrawingMode.Point_To_Point
                RaiseEvent OnMouseMove(e)
                UpdateSurface()
            Case DrawTool.EnumDrawingMode.FreeForm
                If e.Button = MouseButtons.Left Then
                    ParentForm.Pattern.AddNode(New Node(e.X, e.Y, Now))
                    RaiseEvent OnMouseMove(e)
                    UpdateSurface()
                End If
        End Select
    End Sub
    Public Sub Click(ByVal e As EventArgs)
        UpdateSurface()
    End Sub
    Public Sub DoubleClick(ByVal e As EventArgs)
        UpdateSurface()
    End Sub
    Public Sub UpdateSurface()
        RaiseEvent OnUpdateSurface()
    End Sub
    Private Sub DrawLine(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal P1 As Node, ByVal P2 As Node, ByVal i As Integer)
        e.Graphics.DrawLine(Pencil, P1.x, P1.y, P2.x, P2.y)
        DrawPointTest(e, P2, i)
    End Sub
    Public Sub DrawPointTest(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal P As Node, ByVal i As Integer)
        ' A fresh font and brush are created and disposed for every label.
        Using LabelFont As New Font("Arial", 12), LabelBrush As New SolidBrush(Color.OrangeRed)
            e.Graphics.DrawString(i.ToString, LabelFont, LabelBrush, P.x, P.y)
        End Using
    End Sub
End Class
