Namespace Rules

    ''' <summary>
    ''' What the data form shows and hides after a FormDisplayTrigger property changed: the form
    ''' collapses the rows of HideProperties, then opens the rows of ShowProperties.
    ''' </summary>
    Public Class DataFormDisplayRule

        Public Property ShowProperties As New List(Of String)
        Public Property HideProperties As New List(Of String)

        ''' <summary>Shows the property when Show is True, hides it otherwise.</summary>
        Public Sub AddToogleType(PropertyName As String, Show As Boolean)
            AddToogleType(New List(Of String) From {PropertyName}, Show)
        End Sub

        ''' <summary>Shows the properties when Show is True, hides them otherwise.</summary>
        Public Sub AddToogleType(PropertyNames As IEnumerable(Of String), Show As Boolean)
            If Show Then
                ShowProperties.AddRange(PropertyNames)
            Else
                HideProperties.AddRange(PropertyNames)
            End If
        End Sub

        ''' <summary>Swaps the two lists: what was to be shown is hidden and the other way round.</summary>
        Public Sub Invert()
            Dim s = ShowProperties
            ShowProperties = HideProperties
            HideProperties = s
        End Sub

    End Class

End Namespace
