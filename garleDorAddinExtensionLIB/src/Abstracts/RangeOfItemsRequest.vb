Namespace Abstracts

    ''' <summary>Which items of a list to return: all, the first MaxItems or the last MaxItems.</summary>
    <Serializable()> Public Class RangeOfItemsRequest
        Inherits BaseAbstract

        Public Enum EnumType
            All
            First
            Last
        End Enum

        Public Property SelectionType As EnumType
        Public Property MaxItems As Integer

    End Class

End Namespace
