Namespace Abstracts

    ''' <summary>A node of the news tree: the root, a category or a news source (NewsSourceGUID), with its children.</summary>
    <Serializable()> Public Class NewsSourceNavigation
        Inherits BaseAbstract

        Public Enum EnumType
            ROOT
            Category
            NewsSource
            CnMarketNews
            Search
            Link
            Configuration
            News = NewsSource
            Source = NewsSource
            Node = Category
        End Enum

        Public Property Title As String
        Public Property NavigationType As EnumType
        Public Property NewsSourceGUID As String
        Public Property Items As New ObjectModel.ObservableCollection(Of NewsSourceNavigation)

        Public Sub Add(e As NewsSourceNavigation)
            If e IsNot Nothing Then Items.Add(e)
        End Sub

    End Class

End Namespace
