Namespace Addin

    ''' <summary>
    ''' The program's messaging for add-ins: reports sent by e-mail.
    ''' </summary>
    Public Class AddInMessagingApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInMessagingInterface, Interfaces.LinxMessaging

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Messaging"
            End Get
        End Property

        ''' <summary>
        ''' One method serves both interfaces, so contract callers and Linx clients run the same
        ''' code. Host is cast on every call, so a Host without IAddInMessagingInterface throws
        ''' InvalidCastException here.
        ''' </summary>
        Public Function SendReport(e As Arguments.DataReportArgument) As Response.BasicResponse Implements Interfaces.IAddInMessagingInterface.SendReport, Interfaces.LinxMessaging.SendReport
            Return CType(Host, Interfaces.IAddInMessagingInterface).SendReport(e)
        End Function

    End Class

End Namespace
