Namespace Abstracts

    <Serializable()> Public Class SubscriptionObject
        Inherits BaseAbstract

    End Class

End Namespace
