' Keeps a list of news sources and a navigation tree over them, fetches each source's RSS feed
' over HTTP, caches the raw feed text on disk and ranks each source by keyword matches. Start
' either seeds a ROOT source and a small default tree, or reloads the tree from storage, and
' SaveItems writes both back. A network load goes LoadFeedNow, then SaveToDisc, timestamp,
' SetTitle and SetRank, while disk loads skip the fetch and only refresh title and rank.
' ProcessBackGroundService first updates the source named by LoadPriority, then every source that
' needs an update or re-rank and is not yet marked updated.
Imports garleDor.Abstracts
Imports garleDor.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Addin.AddInSystemInfoApplication
Imports System.IO
Imports System.Xml.Linq
Imports System.Reactive.Concurrency
Imports Reactive.PortableLinx.Server
Imports SylaTro.Communications.ZalbeVia
Imports System.ServiceModel.Syndication
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Core
	<Serializable> _
	Public NotInheritable Class NewsApplication
		Inherits GenericItemsApplication

		''' <summary>
		''' Tree of navigation nodes, stored apart from Items under the NewsNavigation store and
		''' reloaded in Start when items already exist.
		''' </summary>
		Public Navigation As New ObservableCollection(Of BaseAbstract)

		''' <summary>
		''' Holds the raw text together with its parsed feed. A parse failure is swallowed, so Feed
		''' stays a new empty SyndicationFeed rather than Nothing, and ranking then sees zero items.
		''' </summary>
		Friend Class FeedContent
			Friend RawData As String
			Friend Feed As New SyndicationFeed

			Public Sub New(s As String)
				RawData = s
				Try
					' A VB string compared with Nothing also matches an empty string, so both null
					' and empty text skip parsing.
					If s <> Nothing Then
						Feed = System.ServiceModel.Syndication.SyndicationFeed.Load(Xml.XmlReader.Create(New StringReader(s)))
					End If
				Catch
				End Try
			End Sub
		End Class

		Public Sub New(ByVal m As MasterApplication, ByVal d As IOApplication.EnumDataStore)
			MyBase.New(m, d)
			httpCall.InnerHttpHelper.AltProcessorPage = Nothing
		End Sub

		''' <summary>
		''' VB runs field initializers after MyBase.New and before the rest of the constructor body,
		''' so this object already exists when the constructor touches it.
		''' </summary>
		Dim httpCall As New HttpHelperSync

		Public Overrides Sub SaveItems()
			MyBase.SaveItems()
			SaveItems(Navigation, IOApplication.EnumDataStore.NewsNavigation)
		End Sub

		Public Property LoadPriority As String

		Private Shared Function GetRFC822Date(d As Date) As String
			Dim tz = System.TimeZoneInfo.Local.GetUtcOffset(Date.Now).Hours
			Dim sz = "+" & tz.ToString.PadLeft(2, "0"c)
			If tz < 0 Then sz = "-" & (tz * -1).ToString.PadLeft(2, "0"c)
			Return d.ToString("ddd, dd MMM yyyy HH:mm:ss " & sz.PadRight(5, "0"c), Globalization.CultureInfo.InvariantCulture)
			' pubDate>Fri, 03 Jan 2014 00:00:00 +0000</pubDate>
		End Function

		Private Function ToRFC822Date(d As Date) As String
			Return GetRFC822Date(d)
		End Function

		''' <summary>
		''' Walks the element tree recursively. Elements named insertDate are removed. A pubDate or
		''' lastBuildDate containing "UTC" has that removed, loses its last space-separated word, is
		''' parsed with CDate and is written back in RFC 822 form with a +0000 offset.
		''' </summary>
		Private Sub ProcessRSSNodes(RSSNodes As XElement)
			If (RSSNodes.Name.LocalName.Contains("Date")) Then
				Dim d As Date
				Dim S As String = RSSNodes.Value
				Select Case RSSNodes.Name.LocalName
					Case "insertDate"
						RSSNodes.Remove()
						' A removed element is not descended into.
						Return
					Case "pubDate", "lastBuildDate"
						If (S.Contains("UTC")) Then
							S = S.Replace("UTC", "").Trim()
							S = S.Substring(0, S.LastIndexOf(" "))
							d = CDate(S)
							RSSNodes.Value = d.ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture)
						End If
				End Select
			End If
			For Each RSSNode In RSSNodes.Elements
				ProcessRSSNodes(RSSNode)
			Next
		End Sub

		''' <summary>
		''' Returns Nothing when the request gives no result, is cancelled or returns empty text.
		''' Otherwise it normalizes the dates and wraps the rewritten XML. If the XML cannot be
		''' loaded, the untouched response is wrapped instead and FeedContent attempts its own
		''' parse.
		''' </summary>
		Friend Function LoadFeedNow(e As Uri) As FeedContent
			Dim as1 = httpCall.GetStringSyncUsingRequest(e, Nothing, Nothing, True)
			If as1 Is Nothing Then Return Nothing
			If as1.Cancelled OrElse as1.Result = Nothing Then Return Nothing
			Try
				Dim S As String = as1.Result
				Dim doc As XDocument = XDocument.Load(New StringReader(S))

				ProcessRSSNodes(doc.FirstNode)
				' Only the first node is serialized back, so the XML declaration is not part of
				' the cached text.
				S = doc.FirstNode.ToString

				Dim d As New FeedContent(S)
				Return d
			Catch
				Dim d As New FeedContent(as1.Result)
				Return d
			End Try

		End Function

		''' <summary>
		''' Combines the ROOT source's keywords with the source's own, keeping only rankable ones.
		''' This requires the ROOT item that Start creates. Each keyword's feed rank is converted
		''' with CInt, zeros are dropped and the rest averaged: ranks 4, 0 and 2 give (4+2)/2 = 3.
		''' All zeros give 0.
		''' </summary>
		Friend Function GetRank(n As IEnumerable(Of KeyWord), s As SyndicationFeed) As Decimal
			Dim ar = GetRoot().Keywords.Concat(n).Where(Function(x) x.IsRankable).ToList
			If ar.Count = 0 Then Return 0
			Dim ir As New List(Of Integer)
			ar.ToList.ForEach(Sub(x) ir.Add(CInt(GetRank(x, s))))
			Dim nz = ir.Where(Function(i) i <> 0).ToList
			If (nz.Count = 0) Then Return 0
			Dim d = Convert.ToDecimal(nz.Average())
			Return d
		End Function

		''' <summary>
		''' An item scores only if the keyword accepts its publish date. The text scored is the
		''' title, plus the summary unless the keyword ranks headlines only.
		''' </summary>
		Friend Function GetRank(n As KeyWord, s As SyndicationItem) As Decimal
			If n.CanRankByDate(s.PublishDate.DateTime) Then
				Dim txt As String = ""
				If s.Title IsNot Nothing Then txt = s.Title.Text
				If s.Summary IsNot Nothing AndAlso n.RankHeadlineOnly = False Then txt &= " " & s.Summary.Text
				Return n.RankText(txt)
			End If
			Return 0
		End Function

		Friend Function GetRank(n As KeyWord, s As SyndicationFeed) As Decimal
			Dim ir As New List(Of Integer)
			' CInt rounds each item's rank to the nearest integer before averaging, so fractional
			' item ranks are not kept.
			s.Items.ToList.ForEach(Sub(i) ir.Add(CInt(GetRank(n, i))))
			Dim ar = ir.Where(Function(i) i <> 0).ToList
			Dim X As Double = 0
			' The count is used as a Boolean, so the average is taken only when at least one item
			' scored above zero.
			If ar.Count Then X = ar.Average
			Return X
		End Function

        Friend Sub SetRank(ByVal n As NewsSource, FeedContent As FeedContent)
            n.Rank = GetRank(n.Keywords, FeedContent.Feed)
        End Sub

		Friend Sub RemoveFeed(n As NewsSource)
			Master.Applications.IO.DeleteStore(n.GetFilename, EnumSubDirectory.GarleDorAppDataNews)
			Items.Remove(n)
		End Sub

		Private Sub SaveToDisc(FeedContent As FeedContent, NewsSource As NewsSource)
			Master.Applications.IO.SaveStore(NewsSource.GetFilename(), EnumSubDirectory.GarleDorAppDataNews, FeedContent.RawData)
		End Sub

		Friend Function LoadFeedFromDisc(NewsSourceGUID As String) As FeedContent
			Dim ns As NewsSource = GetByGUID(NewsSourceGUID)
			NewsSourceGUID = Nothing

			' An unknown GUID yields Nothing instead of reading the disk.
			If ns Is Nothing Then Return Nothing
			Return LoadFeedFromDisc(ns)
		End Function

		''' <summary>
		''' Re-reads the cached text without any network call and refreshes rank and title from it.
		''' UpdateRank relies on this.
		''' </summary>
		Friend Function LoadFeedFromDisc(n As NewsSource) As FeedContent
			Dim S = Master.Applications.IO.LoadStore(n.GetFilename(), EnumSubDirectory.GarleDorAppDataNews)
			Dim FeedContent As New FeedContent(S)
			SetRank(n, FeedContent)
			SetTitle(n, FeedContent)
			Return FeedContent
		End Function

		Private Function LoadFeedFromParsedSyndication(e As String) As SyndicationFeed
			Dim S As SyndicationFeed
			Try
				S = System.ServiceModel.Syndication.SyndicationFeed.Load(Xml.XmlReader.Create(New StringReader(e)))
			Catch
				S = Nothing
			End Try
			Return S
		End Function

		Public Function GetRoot() As NewsSource
			Return GetByGUID("ROOT")
		End Function

		Friend Function LoadFeedIfRequiredByLastUpdated(e As NewsSource) As FeedContent
			If e.RequiresUpdate Then
				Return LoadFeed(e)
			Else
				Return LoadFeedFromDisc(e)
			End If
		End Function

		''' <summary>
		''' Fills the title only when it is empty. A feed without a title throws, which is ignored
		''' here.
		''' </summary>
		Private Sub SetTitle(NewsSource As NewsSource, FeedContent As FeedContent)
			Try
				If NewsSource.Title = Nothing Then NewsSource.Title = FeedContent.Feed.Title.Text
			Catch
			End Try
		End Sub

		Private Function LoadFeed(e As NewsSource) As FeedContent
			Dim FeedContent = LoadFeedNow(New Uri(e.URL))
			' On a failed fetch nothing is saved and the timestamp is left unchanged.
			If FeedContent Is Nothing Then Return Nothing
			SaveToDisc(FeedContent, e)
			e.TimeStampLastUpdated()
			SetTitle(e, FeedContent)
			SetRank(e, FeedContent)
			' After each successful fetch, cached files older than four hours are deleted from the
			' news folder.
			Master.Applications.IO.CleanStaleFiles(EnumSubDirectory.GarleDorAppDataNews, "*.*", New TimeSpan(4, 0, 0))
			Return FeedContent
		End Function

		Public Overrides Sub Start()
			MyBase.Start()
			If Items.Count = 0 Then
				Dim NewsSourceNavigationRoot As NewsSourceNavigation = New NewsSourceNavigation
				NewsSourceNavigationRoot.Title = "All News"
				NewsSourceNavigationRoot.NavigationType = NewsSourceNavigation.EnumType.ROOT
				NewsSourceNavigationRoot.NewsSourceGUID = "ROOT"
				' The ROOT source has no URL and shares the "All News" title with its navigation
				' node.
				Dim NewsSourceRoot = New NewsSource(NewsSourceNavigationRoot.Title, "")
				NewsSourceRoot.ItemGUID = "ROOT"
				NewsSourceRoot.Title = NewsSourceNavigationRoot.Title
				NewsSourceRoot.LastUpdated = Now.AddYears(200)
				Items.Add(NewsSourceRoot)

				Dim MarketNewsTree = New NewsSourceNavigation
				MarketNewsTree.Title = "Market News"
				MarketNewsTree.NavigationType = NewsSourceNavigation.EnumType.CnMarketNews
				NewsSourceNavigationRoot.Items.Add(MarketNewsTree)

				Dim MyNewsTree = New NewsSourceNavigation
				MyNewsTree.NavigationType = NewsSourceNavigation.EnumType.NewsSource
				NewsSourceRoot = New NewsSource("My News", "http://www.cnbc.com/id/20761872/device/rss/rss.xml")
				Items.Add(NewsSourceRoot)

				' The navigation node refers to its source only through ItemGUID.
				MyNewsTree.NewsSourceGUID = NewsSourceRoot.ItemGUID
				MyNewsTree.Title = NewsSourceRoot.Title
				MarketNewsTree.Items.Add(MyNewsTree)
				Navigation.Add(NewsSourceNavigationRoot)
			Else
				LoadItems(IOApplication.EnumDataStore.NewsNavigation, Navigation)
			End If
		End Sub

		Friend Overrides Function ProcessBackGroundService() As DataRouter

			Dim DR As New DataRouter(DataPoolManager.EnumServicesSubTypes.NDR_News_Processing, Nothing, DataRouter.EnumDataRouterType.System_Processor)
			If LoadPriority <> Nothing Then
                Dim ns = Items.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.ItemGUID = LoadPriority)
                ' After this update the source is marked IsUpdated, so the filter below skips it
                ' in the same pass.
                If (ns IsNot Nothing) Then UpdateNewsSource(ns)
			End If
			' The filter runs over a copied list. IsUpdated keeps already processed sources from
			' being fetched again in later passes.
			Items.ToList().Where(Function(a) (CType(a, NewsSource).RequiresUpdate OrElse CType(a, NewsSource).RequiresRankUpdate) AndAlso (Not CType(a, NewsSource).IsUpdated)).ToList().ForEach(AddressOf UpdateNewsSource)
			Return DR
		End Function

		Private Sub UpdateNewsSource(Feed As NewsSource)
            LoadFeed(Feed)
            Dim Source As NewsSource = Items.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.ItemGUID = Feed.ItemGUID)
			' The flags are set whether or not LoadFeed returned content.
			If Source IsNot Nothing Then Source.IsUpdated = True : Source.RequiresRankUpdate = False
		End Sub

		Public Sub UpdateRank(ByVal e As NewsSource)
			LoadFeedFromDisc(e)
		End Sub

		''' <summary>
		''' When the GUID matches nothing, the resulting exception is swallowed and nothing is
		''' removed.
		''' </summary>
		Public Sub RemoveNewsSourceByNewsSourceNavigation(ByVal o As NewsSourceNavigation)
			Dim NS As NewsSource = GetByGUID(o.NewsSourceGUID)
			Try
				Master.Applications.IO.DeleteStore(NS.GetFilename, EnumSubDirectory.GarleDorAppDataNews)
				Items.Remove(NS)
			Catch

			End Try
		End Sub

		''' <summary>
		''' Works depth-first: it marks the node, removes its linked source and cache file, recurses
		''' into the children, then empties the child list.
		''' </summary>
		Public Sub RemoveNewsSourceNavigation(ByVal o As NewsSourceNavigation)
			o.MarkForRemoval()
			RemoveNewsSourceByNewsSourceNavigation(o)
			For Each o1 As BaseAbstract In o.Items
				RemoveNewsSourceNavigation(o1)
			Next
			o.Items.Clear()
		End Sub
	End Class
End Namespace
