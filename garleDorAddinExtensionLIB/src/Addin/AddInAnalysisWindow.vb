Namespace Addin

    ''' <summary>
    ''' An add-in shown in the program's analysis window. The host connects it, calls StartUpUI once
    ''' it is placed, and Dispose when the window closes or switches to another analysis.
    ''' </summary>
    Public MustInherit Class AddInAnalysisWindow : Inherits UserControl : Implements IgarleDorAddin, IDisposable

        Private _Disposed As Boolean

        Public MustOverride ReadOnly Property AddinInfo As AddinClassInfo Implements Interfaces.IAddinClassInfo.AddinInfo

        ''' <summary>The icon of the window's ribbon button (Header's analysis group); none by default.</summary>
        Public Overridable ReadOnly Property Icon As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Property garleDor As AddInConnectionAnalysis

        ''' <summary>Builds the window's content; called by the host after the window is placed.</summary>
        Public MustOverride Sub StartUpUI()

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _Disposed
            End Get
        End Property

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _Disposed Then
                If disposing Then garleDor = Nothing
                _Disposed = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
