Namespace Arguments

    ''' <summary>A report an add-in sends through the program: where to (Targets), subject and text.</summary>
    <Serializable()> Public Class DataReportArgument
        Inherits Abstracts.BaseAbstract

        ''' <summary>
        ''' None is 0 and Email is 1.
        ''' </summary>
        Public Enum EnumTargets
            None
            Email
        End Enum

        ''' <summary>
        ''' A new argument targets Email unless it is set otherwise.
        ''' </summary>
        Public Property Targets As EnumTargets = EnumTargets.Email
        Public Property Subject As String
        Public Property ToMessage As String
        ''' <summary>
        ''' Marked NonSerialized, so the address comes back as Nothing after binary deserialization,
        ''' while Subject and ToMessage survive.
        ''' </summary>
        <NonSerialized()> Private _EmailAddress As System.Net.Mail.MailAddress
        Public Property EmailAddress As System.Net.Mail.MailAddress
            Get
                Return _EmailAddress
            End Get
            Set(value As System.Net.Mail.MailAddress)
                _EmailAddress = value
            End Set
        End Property

    End Class

End Namespace
