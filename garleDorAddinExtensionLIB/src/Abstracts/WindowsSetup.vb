Namespace Abstracts

    ''' <summary>
    ''' How the host opens a window for a piece of content: its title, size and limits, whether it
    ''' can be resized, is saved with the layout and may appear only once per layout view.
    ''' </summary>
    <Serializable()> Public Class WindowsSetup
        Inherits BaseAbstract

        Public Property Title As String
        Public Property Width As Double = 400
        Public Property Height As Double = 300
        Public Property MinWidth As Double
        Public Property MinHeight As Double
        Public Property CanResize As Boolean = True
        Public Property SavesToLayout As Boolean = True
        Public Property AllowOnlyOnePerLayoutView As Boolean
        Public Property IsMaximized As Boolean

    End Class

End Namespace
