Namespace Addin

    ''' <summary>
    ''' The root of every add-in output: the problems met (Errors). An output with errors is an
    ''' invalid answer; the host reports them instead of using the data.
    ''' </summary>
    <Serializable()> Public Class OutputBase

        Public Property Errors As New Abstracts.Errors

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors IsNot Nothing AndAlso Errors.HasErrors
            End Get
        End Property

        ''' <summary>
        ''' The output value a property extension reads under Key (Nothing or empty: the main value);
        ''' Nothing when the output holds no such value.
        ''' </summary>
        Public Overridable Function GetOutputValue(Key As String) As Double?
            Return Nothing
        End Function

    End Class

End Namespace
