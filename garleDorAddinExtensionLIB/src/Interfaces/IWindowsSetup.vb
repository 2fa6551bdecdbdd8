Namespace Interfaces

    ''' <summary>
    ''' A window that gives its size and title.
    ''' </summary>
    Public Interface IWindowsSetup

        ReadOnly Property WindowSetup As Abstracts.WindowsSetup
    End Interface

End Namespace
