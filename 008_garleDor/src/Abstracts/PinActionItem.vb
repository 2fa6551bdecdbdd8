' Builds a tree of titled items with X/Y positions. Each item saves its children recursively under
' a "Chidren" element, and each child it loads gets a link back to its parent. Disposing an item
' disposes its whole subtree and clears the parent links.
Namespace Abstracts

    <Serializable()>
    Public NotInheritable Class PinActionItem
        Inherits BaseAbstract
        Implements IDisposable

        Public Property Children As New List(Of PinActionItem)

        Public Property Title As String = "Untitled Item"

        Public Property X As Integer

        Public Property Y As Integer

        Public Property Parent As PinActionItem

        Private disposedValue As Boolean

        Public Sub New()

        End Sub

        Public Sub New(e As XElement, iParent As PinActionItem)

            ' Children loaded inside Load already receive Me as their parent; this item's own
            ' Parent is set only after its subtree is loaded.
            Load(e)
            Parent = iParent

        End Sub

        Public Overrides Function Save() As XElement
            Dim b As XElement = MyBase.Save
            ' The element name has to match the one Load looks for, or saved children won't be
            ' read back.
            Dim c As XElement = CreateNewByName("Chidren")

            For Each e In Children
                c.Add(e.Save())
            Next

            b.Add(c)

            Return b

        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)

            ' Exceptions are swallowed, so children loaded before a failure stay in the list and
            ' the rest are dropped.
            Try

                If e.Element("Chidren") Is Nothing = False Then

                    For Each c In e.Element("Chidren").Elements
                        Children.Add(New PinActionItem(c, Me))
                    Next

                End If

            Catch ex As Exception

            End Try

        End Sub

        Public Sub Clear()

            ' Disposing each child clears its own children in turn, so Clear tears down the whole
            ' subtree before emptying this list.
            For Each b In Children
                b.Dispose()
            Next

            Children.Clear()

        End Sub

        Protected Sub Dispose(disposing As Boolean)
            ' disposedValue makes repeated Dispose calls harmless; the subtree is only cleared on
            ' the first one.
            If Not disposedValue Then
                If disposing Then
                    Clear()
                    Parent = Nothing
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
