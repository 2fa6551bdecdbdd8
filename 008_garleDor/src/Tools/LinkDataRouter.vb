' Carries a selected object from a source to a link drop-down and tags it as a quote, an account
' or custom data in LinkType.
Imports garleDor.Abstracts

Namespace Tools
<Serializable()>
Public NotInheritable Class LinkDataRouter
    Inherits EventArgs
    Public SourceID, LinkDropDownID As String
    Public LinkType As EnumLinkType = EnumLinkType.Quote
    Enum EnumLinkType
        Custom
        Quote
        Account
    End Enum
    Public Data As Object
    Sub New()

    End Sub
    Sub New(ByVal isourceID As String, ByVal q As BaseAbstract, ByVal iLinkDropDownID As String)
        Me.SourceID = isourceID
        Me.Data = q
        Me.LinkType = __DetermineType(q)
        Me.LinkDropDownID = iLinkDropDownID
    End Sub
    Private Function __DetermineType(q As BaseAbstract) As EnumLinkType
        ' The first matching TypeOf case wins. Nothing matches neither type and becomes Custom.
        Select Case True
            Case TypeOf q Is Quote
                Return EnumLinkType.Quote
            Case TypeOf q Is AccountBase
                Return EnumLinkType.Account
            Case Else
                Return EnumLinkType.Custom
        End Select
    End Function
End Class
End Namespace
