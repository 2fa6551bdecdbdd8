Namespace Abstracts

    ''' <summary>Which kinds of accounts an account list shows.</summary>
    <Serializable()> Public Class AccountListFilter
        Inherits BaseAbstract

        Public Property ShowLiveAccounts As Boolean = True
        Public Property ShowPracticeAccounts As Boolean = True
        Public Property ShowGroupAccounts As Boolean = True

    End Class

End Namespace
