Namespace Interfaces

    ''' <summary>
    ''' An input with its own input window.
    ''' </summary>
    Public Interface IHaveCustomUserInputInterface

        Function GetCustomUserInputInterface() As Object
        Function GetCustomUserInputWindowSetup() As Abstracts.WindowsSetup
    End Interface

End Namespace
