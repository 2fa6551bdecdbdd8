Namespace Abstracts

    ''' <summary>A message the program sends (e-mail): key, sender, receiver, subject and body.</summary>
    <Serializable()> Public Class Message
        Inherits BaseAbstract

        Public Property [To] As String
        Public Property From As String
        Public Property Subject As String
        Public Property Body As String

    End Class

End Namespace
