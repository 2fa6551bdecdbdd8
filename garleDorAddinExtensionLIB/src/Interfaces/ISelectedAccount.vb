Namespace Interfaces

    ''' <summary>
    ''' A view with a selected account.
    ''' </summary>
    Public Interface ISelectedAccount

        Property SelectedAccount As Abstracts.AccountBase
    End Interface

End Namespace
