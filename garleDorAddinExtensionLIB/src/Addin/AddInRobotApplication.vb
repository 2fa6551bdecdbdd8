Namespace Addin

    ''' <summary>
    ''' The program's robot part, as the add-ins and remote clients reach it.
    ''' </summary>
    Public Class AddInRobotApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInRobotApplicationInterface, Interfaces.LinxRobot

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Robot"
            End Get
        End Property

    End Class

End Namespace
