Namespace Interfaces

    ''' <summary>
    ''' An object that tells the data form which properties to show and hide after a FormDisplayTrigger property changed.
    ''' </summary>
    Public Interface IGenerateDataFormDisplayRules

        Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule
    End Interface

End Namespace
