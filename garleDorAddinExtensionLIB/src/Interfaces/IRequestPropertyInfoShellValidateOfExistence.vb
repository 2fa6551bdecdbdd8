Namespace Interfaces

    ''' <summary>
    ''' Asks listeners whether a property is mapped (data form).
    ''' </summary>
    Public Interface IRequestPropertyInfoShellValidateOfExistence

        Event OnRequestPropertyInfoShellValidateOfExistence(p As Data.PropertyInfoShell, ByRef Exist As Boolean)
    End Interface

End Namespace
