Namespace Abstracts
    ''' <summary>
    ''' The workspace layout the program opens and saves (MasterApplication.CurrentLayout,
    ''' IOApplication): the MonitorScreen of a layout, its title and file names, under the name the
    ''' core uses.
    ''' </summary>
    <Serializable()>
    Public Class Layout
        Inherits MonitorScreen
    End Class
End Namespace
