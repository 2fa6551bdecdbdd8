' Keeps a collection of items that are stored as XML in a data store through the master
' application's IO service. Saving builds a root element for this application, adds one saved
' element per item and passes the document to the IO service for a store. Loading reads the
' store's document, creates an object for each child element from the element's local name, calls
' Load on it and appends it. Start runs LoadItems and then raises OnStart, and foreground
' processing removes items flagged for removal when a pending flag is set.
Imports System.Collections.ObjectModel

Namespace Core
    <System.Serializable>
    Public Class GenericItemsApplication
        Inherits BaseApplication

        Public Delegate Sub OnItemChangingEventHandler(Sender As GenericItemsApplication, c As garleDor.Abstracts.BaseAbstract)

        Public Event OnItemChanging As OnItemChangingEventHandler


        Public Delegate Sub OnSaveChangesEventHandler(Sender As GenericItemsApplication)

        Public Event OnSaveChanges As OnSaveChangesEventHandler

        Public Delegate Sub OnStartEventHandler()

        Public Event OnStart As OnStartEventHandler


        ''' <summary>
        ''' The store given here is the one used by the parameterless SaveItems and LoadItems;
        ''' otherwise it stays NoneSet.
        ''' </summary>
        Sub New(e As MasterApplication, d As IOApplication.EnumDataStore)
            MyBase.New(e)
            Me.DataStore = d
        End Sub

        Public Overridable Property Items As New ObservableCollection(Of Abstracts.BaseAbstract)

        Private DataStore As IOApplication.EnumDataStore = IOApplication.EnumDataStore.NoneSet

        Friend HasPendingForegroundServiceTask As Boolean
        Friend HasPendingBackGroundServiceTask As Boolean

        Friend Overridable Function ProcessBackGroundService() As garleDor.Data.DataContainers.DataRouter
            Return Nothing
        End Function

        ''' <summary>
        ''' The flag is cleared before removal, so one request leads to one removal pass.
        ''' </summary>
        Friend Overridable Sub ProcessForegroundServices()
            If HasPendingForegroundServiceTask Then
                HasPendingForegroundServiceTask = False
                RemoveAllByMarkedForRemoval()
            End If
        End Sub


        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            ' Items is released only when disposing managed state, after the base class has run
            ' its own Dispose.
            If disposing Then Items = Nothing
        End Sub

        Friend Function GetByGUID(e As String) As Abstracts.BaseAbstract
            ' Nothing entries are skipped, and when more than one item has the GUID the earliest
            ' one is returned; if none match, the result is Nothing.
            Return Items.FirstOrDefault(Function(x) (x IsNot Nothing) AndAlso (x.ItemGUID = e))
        End Function

        Friend Sub SaveItems(i As ObservableCollection(Of Abstracts.BaseAbstract), s As IOApplication.EnumDataStore)
            Dim u As XDocument = New XDocument
            u.Add(SaveToXElementX(i))
            Master.Applications.IO.SaveStore(s, u)
        End Sub

        Sub RemoveAllByMarkedForRemoval()
            Try
                ' Matches are copied to a list before removal so the collection is not changed
                ' while it is being enumerated; any exception is swallowed. For example, [A
                ' marked, B, C marked] becomes [B].
                Items.Where(Function(x As Abstracts.BaseAbstract) (x IsNot Nothing) AndAlso x.MarkedForRemoval).ToList.ForEach(Sub(A As Abstracts.BaseAbstract)
                                                                                                                                   Items.Remove(A)

                                                                                                                               End Sub)
            Catch

            End Try
        End Sub

        Function SaveToXElementX(i As ObservableCollection(Of Abstracts.BaseAbstract)) As XElement
            Dim Root As XElement = Abstracts.SuperSubBaseAbstract.CreateNewXElement(Me)
            Dim c As List(Of Abstracts.BaseAbstract) = i.ToList
            ' Each item is cast to SuperSubBaseAbstract, so an item of any other type makes the
            ' cast throw.
            c.ForEach(Sub(p) Root.Add(DirectCast(p, Abstracts.SuperSubBaseAbstract).Save))
            Return Root
        End Function


        Function SaveToXElementX() As XElement
            Return SaveToXElementX(Items)
        End Function

        Sub LoadFromXElementX(Root As XElement)
            LoadFromXElementX(Root, Items)
        End Sub

        Sub LoadFromXElementX(Root As XElement, i As ObservableCollection(Of Abstracts.BaseAbstract))
            Dim v As Abstracts.BaseAbstract
            If Root IsNot Nothing Then
                Root.Elements.ToList.ForEach(Sub(e As XElement)
                                                 ' The element's local name selects which type is
                                                 ' instantiated, and Load then fills it from the same
                                                 ' element.
                                                 v = DirectCast(Abstracts.SuperSubBaseAbstract.CreateObjectInstance(e.Name.LocalName), Abstracts.BaseAbstract)
                                                 DirectCast(v, Abstracts.SuperSubBaseAbstract).Load(e)
                                                 ' Items are appended and existing entries are kept,
                                                 ' so loading the same store twice doubles the
                                                 ' entries.
                                                 i.Add(v)
                                             End Sub)
            End If
        End Sub

        Overridable Sub SaveItems()
            SaveItems(Items, DataStore)
        End Sub

        Sub LoadItems(s As IOApplication.EnumDataStore, i As ObservableCollection(Of Abstracts.BaseAbstract))
            Dim z As XDocument = Master.Applications.IO.loadStoreAsXML(s)
            ' When the store yields no document, the collection is left unchanged.
            If z IsNot Nothing Then LoadFromXElementX(z.Root, i)
        End Sub

        Overridable Sub LoadItems()
            ' Loading happens only into an empty collection, which keeps repeated Start calls from
            ' adding duplicates.
            If Items.Count = 0 Then LoadItems(DataStore, Items)
        End Sub

        Sub NotifyChanging(c As Abstracts.BaseAbstract)
            RaiseEvent OnItemChanging(Me, c)
        End Sub

        Sub NotifySaveChanges()
            RaiseEvent OnSaveChanges(Me)
        End Sub


        Public Overrides Sub Start()
            LoadItems()
            RaiseEvent OnStart()
        End Sub
    End Class

    Public NotInheritable Class IOImportExportArgument
        Friend Data As XElement
        Friend Path As String
        ''' <summary>
        ''' Without arguments, the timestamp is the construction time.
        ''' </summary>
        Friend LastModified As DateTime = Now
        Public Property Successful As Boolean

        Sub New()

        End Sub

        Sub New(n As XNode, l As String, d As DateTime)
            ' A node that is not an XElement makes the cast throw; Nothing passes through and
            ' makes HasData return False.
            Data = DirectCast(n, XElement)
            Path = l
            LastModified = d
        End Sub

        Function HasData() As Boolean
            Return Data IsNot Nothing
        End Function
    End Class
End Namespace
