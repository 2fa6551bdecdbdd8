' A button group whose title is always "Document", since its constructor takes no title.
Namespace Abstracts
Public Class ToolbarDocumentButtonGroup
    Inherits ToolbarButtonGroup

    Sub New()
        MyBase.New("Document")
    End Sub

End Class
End Namespace
