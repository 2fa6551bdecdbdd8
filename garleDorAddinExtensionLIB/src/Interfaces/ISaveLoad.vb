Namespace Interfaces

    ''' <summary>
    ''' An object saved to and loaded from XML.
    ''' </summary>
    Public Interface ISaveLoad
        Function Save() As XElement
        Sub Load(e As XElement)
    End Interface

End Namespace
