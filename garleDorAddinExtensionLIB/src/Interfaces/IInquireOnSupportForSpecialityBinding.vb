Namespace Interfaces

    ''' <summary>
    ''' Asks listeners whether an object needs speciality binding (data form).
    ''' </summary>
    Public Interface IInquireOnSupportForSpecialityBinding

        Event OnInquireOnSupportForSpecialityBinding(o As Object, ByRef Supported As Boolean)
    End Interface

End Namespace
