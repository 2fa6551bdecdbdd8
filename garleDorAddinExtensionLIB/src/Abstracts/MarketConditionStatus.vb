Namespace Abstracts

    ''' <summary>
    ''' The result of evaluating a condition: whether it holds (Valid), the add-in's output it was
    ''' decided on (DataResult), whether the result is to be ignored, and the problems found.
    ''' </summary>
    Public Class MarketConditionStatus
        Inherits BaseAbstract

        Public Property DataResult As Object
        Public Property IgnoreProcessing As Boolean

        Public Sub New()
        End Sub

        ''' <summary>Whether the condition holds: its evaluation added no errors.</summary>
        Public ReadOnly Property Valid As Boolean
            Get
                Return Not Errors.HasErrors
            End Get
        End Property

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors.HasErrors
            End Get
        End Property

        Public Sub AddError(e As Exception)
            Errors.Add(e)
        End Sub

        Public Sub AddError(e As String)
            Errors.Add(e)
        End Sub

        Public ReadOnly Property Has_Not_Error As Boolean
            Get
                Return Not Errors.HasErrors
            End Get
        End Property

        ''' <summary>Whether the condition holds and was evaluated without problems.</summary>
        Public ReadOnly Property Has_And_Error As Boolean
            Get
                Return Valid AndAlso Not Errors.HasErrors
            End Get
        End Property

    End Class

End Namespace
