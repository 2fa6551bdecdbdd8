Namespace Interfaces

    ''' <summary>
    ''' The account services of the running program; 008's AccountApplication implements it. Add-ins reach accounts through the order services, so it declares no member of its own.
    ''' </summary>
    Public Interface IAddInAccountApplicationInterface
    End Interface

End Namespace
