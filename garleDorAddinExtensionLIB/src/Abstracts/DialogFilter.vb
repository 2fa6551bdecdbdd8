Namespace Abstracts

    ''' <summary>One file type of an open or save dialog: its pattern (Filter) and its name.</summary>
    Public Class DialogFilter

        Public Property Filter As String
        Public Property Description As String

        ''' <summary>The extension pattern of the filter (Filter).</summary>
        Public Property ExtensionFilter As String
            Get
                Return Filter
            End Get
            Set(value As String)
                Filter = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(Filter As String, Description As String)
            Me.Filter = Filter
            Me.Description = Description
        End Sub

    End Class

End Namespace
