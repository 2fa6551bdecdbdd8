Namespace Abstracts

    <Serializable()> Public Class NewsSourceNavigation
        Inherits BaseAbstract

        Public Enum EnumType
            News
            Search
            Source
            Node
            Category
            Root
            Link
            Configuration
            CnMarketNews
            NewsSource
        End Enum

    End Class

End Namespace
