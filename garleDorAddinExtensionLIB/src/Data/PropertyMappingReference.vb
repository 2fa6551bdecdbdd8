Namespace Data

    ''' <summary>
    ''' Maps a property (PropertyName) of a box's input to the output of another module (SourceGUID,
    ''' with its Addin and Input); mappings with the same GroupedMappingKey are shown together, in
    ''' Sort_Order.
    ''' </summary>
    <Serializable()> Public Class PropertyMappingReference
        Inherits Abstracts.BaseAbstract

        Public Property PropertyName As String
        Public Property SourceGUID As String
        Public Property GroupedMappingKey As String
        Public Property Auto_Set_GroupedMappingKey As Boolean = True
        Public Property Sort_Order As Integer
        Public Property Addin As Addin.AddinClassInfo
        Public Property Input As Addin.InputBase

        ''' <summary>Whether this mapping takes its value from the module GUID.</summary>
        Public Function IsMatchTypeByGUID(GUID As String) As Boolean
            Return Abstracts.CommonShared.StringEquals(SourceGUID, GUID)
        End Function

    End Class

End Namespace
