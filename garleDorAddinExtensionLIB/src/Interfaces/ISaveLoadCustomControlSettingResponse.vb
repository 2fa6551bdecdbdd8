Namespace Interfaces

    ''' <summary>
    ''' A data-form custom control that keeps its own settings in a property of the edited object.
    ''' </summary>
    Public Interface ISaveLoadCustomControlSettingResponse

        Event OnSaveCustomControlSettingRequest(Setting As XElement, sender As Object)
        Sub LoadCustomControlSetting(e As XElement)
        Sub SaveCustomControlSettingRequest(e As XElement)
    End Interface

End Namespace
