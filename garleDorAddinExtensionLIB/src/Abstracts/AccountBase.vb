Namespace Abstracts

    <Serializable()> Public Class AccountBase
        Inherits AccountSuperBase

    End Class

End Namespace
