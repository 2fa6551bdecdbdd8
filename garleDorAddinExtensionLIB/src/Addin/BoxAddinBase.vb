Namespace Addin

    ''' <summary>
    ''' The base of a box add-in (a control panel): GetData(BoxInput) answers with how the box acts.
    ''' </summary>
    <Serializable()> Public MustInherit Class BoxAddinBase : Inherits AddinBase

        Public Overridable Function GetData(e As BoxInput) As BoxOutput
            Dim r As New BoxOutput
            If e Is Nothing Then
                r.Errors.Add("No box input.")
            Else
                r.Behavior = e.Behavior
            End If
            Return r
        End Function

    End Class

End Namespace
