Namespace Addin

    ''' <summary>
    ''' An add-in that is a tool window of the program (a WPF control the host puts in a window sized
    ''' by WindowSetup). The host connects it (garleDor) after creating it.
    ''' </summary>
    Public MustInherit Class AddInPlatformWindow : Inherits UserControl : Implements IgarleDorAddin, Interfaces.IWindowsSetup

        Public MustOverride ReadOnly Property AddinInfo As AddinClassInfo Implements Interfaces.IAddinClassInfo.AddinInfo
        Public MustOverride ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements Interfaces.IWindowsSetup.WindowSetup

        ''' <summary>The window's icon; none by default.</summary>
        Public Overridable ReadOnly Property Icon As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Property garleDor As AddInConnection

    End Class

End Namespace
