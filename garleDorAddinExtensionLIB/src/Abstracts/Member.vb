Namespace Abstracts

    ''' <summary>The logged-in user: member number, e-mail address and name.</summary>
    <Serializable()> Public Class Member
        Inherits BaseAbstract

        Public Property ID As String
        Public Property EmailAddress As String
        Public Property FirstName As String
        Public Property LastName As String

        ''' <summary>
        ''' Nothing in either name counts as empty; Trim drops the space left by a missing part, so
        ''' Nothing and "Smith" give "Smith", and two missing names give "".
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return (If(FirstName, "") & " " & If(LastName, "")).Trim
            End Get
        End Property

    End Class

End Namespace
