Namespace Addin

    ''' <summary>
    ''' A value an add-in offers to property extensions: the key it is read under, its title and description.
    ''' </summary>
    <Serializable()> Public Class PropertyExtensionOutputValueItem

        Public Property Key As String
        Public Property Title As String
        Public Property Description As String

        Public Overrides Function ToString() As String
            Return If(Title, Key)
        End Function

    End Class

End Namespace
