Namespace Abstracts

    <Serializable()> Public Class Account
        Inherits AccountBase

    End Class

End Namespace
