Namespace Interfaces

    ''' <summary>
    ''' A form that edits one object.
    ''' </summary>
    Public Interface IDataForm

        Property DataFormItem As Object
        Event DataChanged(sender As Object)
    End Interface

End Namespace
