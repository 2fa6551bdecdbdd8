' Attribute that tags a target with a criteria group category, kept in the settable Category
' property and fixed at construction.
Imports System.Runtime.Serialization, garleDor.Abstracts, garleDor.Addin

<Serializable()>
Public NotInheritable Class FinScanCriteriaCategory
    Inherits Attribute
    Public Sub New(ByVal e As FinScanInput.EnumCriteriaGroupType)
        Me.Category = e
    End Sub
    Public Property Category As FinScanInput.EnumCriteriaGroupType
End Class
