Namespace Addin

    ''' <summary>
    ''' The catalogue entry the host keeps for each add-in, with where the host found it (Path,
    ''' FullNameSpaceClassName) and the licences it describes.
    ''' </summary>
    <Serializable()> Public Class AddinClassInfo : Inherits AddinClassInfoBase

        ''' <summary>The file the add-in was loaded from (a *.isl.dll, *.isl.cs or *.isl.vb).</summary>
        Public Property Path As String
        ''' <summary>The full name of the class the host creates for this entry.</summary>
        Public Property FullNameSpaceClassName As String
        Public Property Licenses As New List(Of License.garleDorLicense)
        ''' <summary>The group a custom window add-in is listed under in the ribbon's tools menu.</summary>
        Public Property ToolbarGroupTitle As String

        ''' <summary>A copy of the entry, licences included.</summary>
        Public Overrides Function Copy() As Object
            Dim r = CType(Me.MemberwiseClone(), AddinClassInfo)
            r.Licenses = New List(Of License.garleDorLicense)(Licenses)
            Return r
        End Function

    End Class

End Namespace
