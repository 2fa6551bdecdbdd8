Namespace Abstracts

    ''' <summary>
    ''' A node of the news tree: the root, a category or a news source (NewsSourceGUID), with its
    ''' children. The views name a source node Node (tree), Link (feed) and Source (keywords).
    ''' </summary>
    <Serializable()> Public Class NewsSourceNavigation
        Inherits BaseAbstract

        Public Enum EnumType
            ROOT
            Category
            NewsSource
            CnMarketNews
            Search
            News
            Configuration
            Source = NewsSource
            Link = NewsSource
            Node = NewsSource
        End Enum

        Public Property Title As String
        Public Property NavigationType As EnumType
        Public Property NewsSourceGUID As String
        Public Property Items As New ObjectModel.ObservableCollection(Of NewsSourceNavigation)

        Public Sub Add(e As NewsSourceNavigation)
            If e IsNot Nothing Then Items.Add(e)
        End Sub

        ''' <summary>Saved with its child nodes, so the news store (NewsApplication.SaveItems) keeps the whole tree.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            x.Add(SaveItems("Items", Items.Where(Function(i) i IsNot Nothing)))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Items.Clear()
            If e.Element("Items") Is Nothing Then Exit Sub
            For Each x In e.Element("Items").Elements
                Dim n As New NewsSourceNavigation
                n.Load(x)
                Items.Add(n)
            Next
        End Sub

        ''' <summary>This node or the first node below it whose ItemGUID is ItemGUID; Nothing when none is.</summary>
        Public Function Find(ItemGUID As String) As NewsSourceNavigation
            If CommonShared.StringEquals(Me.ItemGUID, ItemGUID) Then Return Me
            For Each child In Items
                Dim found = If(child Is Nothing, Nothing, child.Find(ItemGUID))
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>The node at or below Root whose Items hold the child with ItemGUID; Nothing when no node does.</summary>
        Public Function FindParent(Root As NewsSourceNavigation, ItemGUID As String) As NewsSourceNavigation
            If Root Is Nothing Then Return Nothing
            For Each child In Root.Items
                If child IsNot Nothing AndAlso CommonShared.StringEquals(child.ItemGUID, ItemGUID) Then Return Root
            Next
            For Each child In Root.Items
                Dim found = FindParent(child, ItemGUID)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

    End Class

End Namespace
