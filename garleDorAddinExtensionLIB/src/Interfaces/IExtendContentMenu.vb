Namespace Interfaces

    ''' <summary>
    ''' A box add-in input that adds items to its context menu.
    ''' </summary>
    Public Interface IExtendContentMenu

        Sub Publish_Box()
        Function GetExtendedContextMenu() As List(Of System.Windows.Controls.MenuItem)
    End Interface

End Namespace
