Namespace Interfaces

    ''' <summary>
    ''' An add-in class that registers several add-ins (a loader); the host registers each entry of GetDynamicAddinList and tells the instance which one it runs through InitiateAddinInfo.
    ''' </summary>
    Public Interface IGenerateMulitpleAddins

        Function GetDynamicAddinList() As List(Of Addin.AddinClassInfo)
        Sub InitiateAddinInfo(e As Addin.AddinClassInfo)
    End Interface

End Namespace
