' Runs a chart-pattern editing session. It lazily creates one pattern, one drawing tool and one
' drawing surface, and lets the user load, save, start over or overlay an image through file
' dialogs. Loading and saving go through the pattern's own LoadFromFile and Save. The chosen file
' is kept in CurrentPath so a plain save can skip the dialog. Surface updates are re-raised to
' listeners, and clearing the pattern's nodes redraws the surface.
Imports System.IO
Imports System.Windows
Imports System.Drawing
Imports OpenFileDialog = System.Windows.Forms.OpenFileDialog
Imports SaveFileDialog = System.Windows.Forms.SaveFileDialog
Imports garleDor.Addin
Imports garleDor.Abstracts

Public NotInheritable Class ChartPatternApplication

#Region "Ctor"

        Public Sub New()

            ' Reaching the pencil through Surface creates the surface here, so _Surface is already
            ' set when RaiseNodesCleared uses the field directly.
            Surface.Pencil.StartCap = Drawing2D.LineCap.Round
            Surface.Pencil.EndCap = Drawing2D.LineCap.Round

        End Sub

#End Region

#Region "Field"

        Private WithEvents _Tool As DrawTool

        Private WithEvents _pattern As ChartPattern

        Private WithEvents _Surface As DrawSurface

#End Region

#Region "Event"

        Public Event OnUpdateSurface()

        Public Event OnLoadOverlatImage(p1 As String)

        Public Event OnPatternLoaded(chartPattern As ChartPattern)

        Public Event OnNewPattern(chartPattern As ChartPattern)

#End Region

#Region "Property"

        ''' <summary>
        ''' Produces "ids_ChartPattern Chart Pattern (*.ids_ChartPattern)|*.ids_ChartPattern", which
        ''' both the open and save dialogs use.
        ''' </summary>
        Private FileFilter As Object = String.Format("{0} Chart Pattern (*.{0})|*.{0}", "ids_ChartPattern")

#End Region

#Region "Instance"

        Public ReadOnly Property Pattern As ChartPattern
            Get
                ' Created on first access; NewPattern replaces it later, and because the field is
                ' WithEvents, the handlers follow the new instance.
                If _pattern Is Nothing Then _pattern = New ChartPattern
                Return _pattern
            End Get
        End Property

        Public ReadOnly Property Tool As DrawTool
            Get
                If _Tool Is Nothing Then _Tool = New DrawTool(Me)
                Return _Tool
            End Get
        End Property

        Public ReadOnly Property Surface As DrawSurface
            Get
                If _Surface Is Nothing Then _Surface = New DrawSurface(Me)
                Return _Surface
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing until a successful load or a confirmed save dialog sets it; a plain save
        ''' to a known path reuses it without asking.
        ''' </summary>
        Private Property CurrentPath As String

#End Region

#Region "Functions"

        Public Sub LoadPattern()

            Dim dlg As New OpenFileDialog
            dlg.Filter = FileFilter
            If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                Dim Text = System.IO.File.ReadAllText(dlg.FileName)

                Try

                    ' CurrentPath and the loaded event change only when LoadFromFile returns True.
                    ' A False return shows nothing, and an exception is reported with its message.
                    If Pattern.LoadFromFile(dlg.FileName) Then

                        Surface.UpdateSurface()
                        MessageBox.Show(String.Format("{0} Loaded!", "Chart Pattern"))
                        CurrentPath = dlg.FileName
                        RaiseEvent OnPatternLoaded(Pattern)

                    End If

                Catch ex As Exception

                    MessageBox.Show(String.Format("{0} Not Loaded! Errors : {1}", "Chart Pattern", ex.Message))

                End Try

            End If

        End Sub

        Public Sub SaveAs()
            SavePattern(True)
        End Sub

        Public Sub SavePattern()
            SavePattern(False)
        End Sub

        Public Sub SavePattern(IsSaveAs As Boolean)

            ' Only the first error's Problem is shown before the save is abandoned.
            If Not Pattern.IsValid() Then MessageBox.Show(String.Format("{0} Errors : {1}", "Chart Pattern", Pattern.Errors.First.Problem)) : Exit Sub

            Dim CanSave As Boolean
            ' Two or more nodes are required. The Released stamp, Finish and NormLength run before
            ' any dialog, so they still apply if the user cancels.
            If Pattern.Nodes.Count > 1 Then
                Pattern.Addin.Released = Now
                Pattern.Finish()
                Pattern.NormLength()
                ' A dialog is shown when no file is known yet or Save As was asked for. Save As
                ' also gives the copy a new UniqueGUID, and the title defaults to the file name
                ' only when empty.
                If CurrentPath = Nothing OrElse IsSaveAs Then

                    Dim dlg As New SaveFileDialog
                    dlg.Filter = FileFilter
                    If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                        If Pattern.Addin.Title = Nothing Then
                            Pattern.Addin.Title = Path.GetFileName(dlg.FileName)
                        End If

                        If IsSaveAs Then
                            Pattern.Addin.UniqueGUID = Guid.NewGuid.ToString
                        End If

                        CurrentPath = dlg.FileName
                        CanSave = True

                    End If

                Else
                    CanSave = True
                End If

                If CanSave Then
                    Try

                        ' Overwrites the whole file with the text form of the Save() result.
                        System.IO.File.WriteAllText(CurrentPath, Pattern.Save().ToString())
                        MessageBox.Show(String.Format("{0} Saved!", "Chart Pattern"))

                    Catch ex As Exception
                        MessageBox.Show(String.Format("{0} Not Saved! Errors : {1}", "Chart Pattern", ex.Message))
                    End Try
                End If
            Else
                MessageBox.Show("There are not enough points to save pattern.")
            End If

        End Sub

        Public Sub NewPattern()
            ' Assigns the field directly, so any old pattern is dropped and CurrentPath is
            ' cleared. The surface is not redrawn here; listeners react to OnNewPattern.
            _pattern = New ChartPattern
            CurrentPath = Nothing
            RaiseEvent OnNewPattern(_pattern)
        End Sub

        Public Sub OveralayImage()

            Dim dlg As New OpenFileDialog
            dlg.Filter = String.Format("{0} Image (*.{0})|*.{0}", "*")
            dlg.Multiselect = False
            dlg.CheckFileExists = True

            If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' The Try wraps the event, so an exception thrown by a listener while loading the
                ' image is shown as a message instead of propagating.
                Try
                    RaiseEvent OnLoadOverlatImage(dlg.FileName)
                Catch ex As Exception
                    MessageBox.Show(String.Format("{0} Not Loaded! Errors : {1}", "Overload Image", ex.Message))
                End Try
            End If

        End Sub

#End Region

#Region "Events"

        Private Sub RaiseOnUpdateSurface() Handles _Surface.OnUpdateSurface
            RaiseEvent OnUpdateSurface()
        End Sub

        Private Sub RaiseNodesCleared() Handles _pattern.NodesCleared
            ' Redraws whenever the current pattern reports its nodes were cleared.
            _Surface.UpdateSurface()
        End Sub

#End Region

End Class
