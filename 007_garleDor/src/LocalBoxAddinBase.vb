''' <summary>
''' Common base for this project's box addins, adding nothing to BoxAddinBase.
''' </summary>
Public MustInherit Class LocalBoxAddinBase
    Inherits Addin.BoxAddinBase
End Class
