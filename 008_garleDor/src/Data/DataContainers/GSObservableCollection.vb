Imports garleDor.Abstracts

Namespace Data.DataContainers

    ''' <summary>
    ''' Fixes the generic collection's item type to BaseAbstract, so callers need no type argument.
    ''' </summary>
    <Serializable> _
    Public NotInheritable Class GSObservableCollection
        Inherits GSObservableCollection(Of BaseAbstract)

        ''' <summary>
        ''' Adds nothing beyond the implicit call to the base parameterless constructor.
        ''' </summary>
        Sub New()
        End Sub

    End Class

End Namespace
