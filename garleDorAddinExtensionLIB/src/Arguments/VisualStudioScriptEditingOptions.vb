Namespace Arguments

    ''' <summary>A script to edit in Visual Studio: its ID (the project's name), language and code.</summary>
    <Serializable()> Public Class VisualStudioScriptEditingOptions
        Inherits Abstracts.BaseAbstract

        Public Property ID As String
        Public Property CodeType As Scripting.ScriptBase.EnumScriptingCodeType = Scripting.ScriptBase.EnumScriptingCodeType.Unspecified
        Public Property ScriptCode As String

        ''' <summary>Gives the script a new ID when it has none.</summary>
        Public Sub ReissueIDIfEmpty()
            If String.IsNullOrWhiteSpace(ID) Then ID = Guid.NewGuid.ToString("N")
        End Sub

    End Class

End Namespace
