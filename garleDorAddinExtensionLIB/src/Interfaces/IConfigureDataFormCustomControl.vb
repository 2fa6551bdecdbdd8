Namespace Interfaces

    ''' <summary>
    ''' An object that configures the custom control the data form made for one of its properties.
    ''' </summary>
    Public Interface IConfigureDataFormCustomControl

        Sub ConfigureDataFormCustomControl(p As Data.PropertyInfoShell, c As Object)
    End Interface

End Namespace
