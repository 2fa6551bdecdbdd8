Namespace Interfaces

    ''' <summary>
    ''' An object that knows which data route (live, practice, back test) and time it runs in.
    ''' </summary>
    Public Interface IDataSourceContext

        ReadOnly Property DataSourceContext As Data.DataSourceContext
        ReadOnly Property DataSourceRoute As Addin.AddInDataApplication.EnumDataSourceRoute
    End Interface

End Namespace
