Namespace Abstracts

    <Serializable()> Public Class TwitterMessage
        Inherits Message

    End Class

End Namespace
