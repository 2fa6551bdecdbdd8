Namespace Addin

    ''' <summary>
    ''' The program's account part, as the add-ins and remote clients reach it.
    ''' </summary>
    Public Class AddInAccountApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInAccountApplicationInterface, Interfaces.LinxAccount

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Account"
            End Get
        End Property

    End Class

End Namespace
