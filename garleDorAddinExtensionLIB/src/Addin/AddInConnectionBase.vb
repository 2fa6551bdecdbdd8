Namespace Addin

    ''' <summary>
    ''' What every connection between an add-in and the running program has: the program's master
    ''' object, the mode the add-in runs in and the progress it reports.
    ''' </summary>
    Public MustInherit Class AddInConnectionBase

        Public Enum EnumRuntimeMode
            Live = 0
            Editor = 1
            Debug = 2
        End Enum

        Private ReadOnly _Master As Object

        Protected Sub New(Master As Object)
            _Master = Master
        End Sub

        Public ReadOnly Property Master As Object
            Get
                Return _Master
            End Get
        End Property

        Public Property RuntimeMode As EnumRuntimeMode

        Private _Data As AddInDataApplication

        ''' <summary>The program's market data.</summary>
        Public ReadOnly Property Data As AddInDataApplication
            Get
                If _Data Is Nothing Then _Data = New AddInDataApplication(Master)
                Return _Data
            End Get
        End Property

        Public Event OnProgress(Progress As Integer)

        ''' <summary>Reports how far a running add-in or script is, in percent (kept within 0 to 100).</summary>
        Public Sub ReportProgress(Progress As Integer)
            RaiseEvent OnProgress(Math.Max(0, Math.Min(100, Progress)))
        End Sub

    End Class

End Namespace
