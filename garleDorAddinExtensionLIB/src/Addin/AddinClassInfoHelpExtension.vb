Namespace Addin

    ''' <summary>
    ''' An add-in entry written as a help file (AddinInfo\&lt;type&gt;\&lt;title&gt;.xml): the entry and,
    ''' under Parameters, the saved default input of the add-in.
    ''' </summary>
    <Serializable()> Public Class AddinClassInfoHelpExtension : Inherits AddinClassInfo

        Private _Parameters As XElement

        ''' <summary>Keeps the saved form of the add-in's input (Nothing adds nothing).</summary>
        Public Sub AddParameters(Input As Object)
            If Input Is Nothing Then Return
            Dim saved As XElement
            If TypeOf Input Is Abstracts.SuperBaseAbstract Then
                saved = CType(Input, Abstracts.SuperBaseAbstract).Save()
            Else
                saved = Abstracts.SuperBaseAbstract.CreateNewXElement(Input)
            End If
            _Parameters = New XElement("Parameters", saved)
        End Sub

        Public Overrides Function Save() As XElement
            Dim r As XElement = MyBase.Save()
            If _Parameters IsNot Nothing Then r.Add(_Parameters)
            Return r
        End Function

    End Class

End Namespace
