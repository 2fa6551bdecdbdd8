Namespace Abstracts

    ''' <summary>A message for the short-text channel; it carries the fields of Message.</summary>
    <Serializable()> Public Class TwitterMessage
        Inherits Message

    End Class

End Namespace
