Namespace Addin

    ''' <summary>
    ''' The program's data services for add-ins (e.garleDor.Data): candles, quotes, live snapshots,
    ''' continuous analyses, module jumps and property-extension values. The contract members go to
    ''' the program's part through IAddInDataApplicationInterface, the others by name.
    ''' </summary>
    Public Class AddInDataApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInDataApplicationInterface, Interfaces.LinxData

        ''' <summary>Where data comes from; the names that mean the same route share a value.</summary>
        Public Enum EnumDataSourceRoute
            ''' <summary>
            ''' Several names share one value, so Enum.ToString or a saved name cannot tell them
            ''' apart. For example, a route of 0 may print as Internet, LIVE or Practice.
            ''' </summary>
            Internet = 0
            LIVE = Internet
            Practice = Internet
            ''' <summary>
            ''' Simulation takes BackTest's value, 3, so Simulation, BackTesting and
            ''' HistoricalBackTest all compare equal to BackTest. No member has the value 1 or 2, so
            ''' casting either of those numbers gives an unnamed route.
            ''' </summary>
            Simulation = BackTest
            BackTest = 3
            BackTesting = BackTest
            HistoricalBackTest = BackTest
        End Enum

        ''' <summary>
        ''' The field is Shared, so every instance uses this one store. The connection base class
        ''' makes a new AddInDataApplication for each connection, and all of those instances still
        ''' see the same entries for as long as the process runs.
        ''' </summary>
        Private Shared ReadOnly _StaticData As New StaticDataStore

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        ''' <summary>
        ''' Each service class overrides this with its own value: Data, Messaging, Monitor, Order,
        ''' SystemInfo and Robot.
        ''' </summary>
        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "Data"
            End Get
        End Property

        ''' <summary>
        ''' Host is cast again on every read. If the program's part does not implement the contract,
        ''' the cast throws InvalidCastException at the call. If Host is Nothing, the cast yields
        ''' Nothing and the member call then throws NullReferenceException.
        ''' </summary>
        Private ReadOnly Property Contract As Interfaces.IAddInDataApplicationInterface
            Get
                Return CType(Host, Interfaces.IAddInDataApplicationInterface)
            End Get
        End Property

        ''' <summary>Objects add-ins keep for the life of the program (an open workbook ...), each owned by a key and an owner.</summary>
        Public ReadOnly Property StaticData As StaticDataStore
            Get
                Return _StaticData
            End Get
        End Property

#Region "Candles and quotes"

        Public Function OHLC(e As TriggerInput) As Data.HistoricalDataPointChain Implements Interfaces.IAddInDataApplicationInterface.OHLC
            Return Contract.OHLC(e)
        End Function

        ''' <summary>The candles an input asks for (its symbol, interval, time span and chart request).</summary>
        Public Function OHLC(e As InputBase) As Data.HistoricalDataPointChain
            ' The order of the tests matters: a TriggerInput goes to the contract before the
            ' indicator test. The cast makes the call bind to the TriggerInput overload instead of
            ' recursing into this one. A Nothing input fails both TypeOf tests and then throws
            ' NullReferenceException on e.Symbol.
            If TypeOf e Is TriggerInput Then Return OHLC(CType(e, TriggerInput))
            ' Indicator inputs go to the program by name with the whole input, rather than with
            ' just their symbol, interval and span.
            If TypeOf e Is InputIndicatorBase Then Return CType(Host.OHLC(CType(e, InputIndicatorBase)), Data.HistoricalDataPointChain)
            ' Any other input falls back to its symbol, interval and span only. None of its other
            ' fields are passed on.
            Return OHLC(e.Symbol, e.Interval, e.Time_Span)
        End Function

        ''' <summary>
        ''' The host call is resolved by name. CType turns a result of the wrong type into
        ''' InvalidCastException and passes Nothing through as Nothing. The other by-name members in
        ''' this class work the same way.
        ''' </summary>
        Public Function OHLC(Symbol As String, Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval, TimeSpan As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan) As Data.HistoricalDataPointChain
            Return CType(Host.OHLC(Symbol, Interval, TimeSpan), Data.HistoricalDataPointChain)
        End Function

        ''' <summary>The candles of one day.</summary>
        Public Function OHLC(Symbol As String, Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval, Day As Date) As Data.HistoricalDataPointChain
            ' This calls the same host member name as the span overload, but passes a Date where
            ' that overload passes an EnumBarTimeSpan.
            Return CType(Host.OHLC(Symbol, Interval, Day), Data.HistoricalDataPointChain)
        End Function

        Public Function Quote(Symbol As String) As Abstracts.Quote
            Return CType(Host.Quote(Symbol), Abstracts.Quote)
        End Function

        ''' <summary>One candle summing up a symbol's day.</summary>
        Public Function GetOHLCSummary(Symbol As String, Day As Date) As Data.HistoricalDataPoint
            Return CType(Host.GetOHLCSummary(Symbol, Day), Data.HistoricalDataPoint)
        End Function

        Public Function GetOptionChainStrikes(Symbol As String, ExpirationDate As Date) As List(Of Abstracts.OptionChain)
            Return CType(Host.GetOptionChainStrikes(Symbol, ExpirationDate), List(Of Abstracts.OptionChain))
        End Function

        Public Function GetAllChartData() As List(Of Data.HistoricalDataPointChain)
            Return CType(Host.GetAllChartData(), List(Of Data.HistoricalDataPointChain))
        End Function

        Public Function GetAllQuotesData() As List(Of Abstracts.Quote)
            Return CType(Host.GetAllQuotesData(), List(Of Abstracts.Quote))
        End Function

        Public Function GetATRPreviousTradingDay(e As Data.AverageTrueRangeRequest) As Data.AverageTrueRange Implements Interfaces.IAddInDataApplicationInterface.GetATRPreviousTradingDay
            Return Contract.GetATRPreviousTradingDay(e)
        End Function

#End Region

#Region "Live feeds and continuous analysis"

        Public Function GetLevel1StreamingSnapShot(e As Arguments.Level1StreamingSnapShotRequest) As Data.LimitedConcurrentQueue(Of Abstracts.Level1Quote) Implements Interfaces.IAddInDataApplicationInterface.GetLevel1StreamingSnapShot
            Return Contract.GetLevel1StreamingSnapShot(e)
        End Function

        Public Function GetLevel2StreamingSnapShot(e As Arguments.Level2StreamingSnapShotRequest) As Data.LimitedConcurrentQueue(Of Abstracts.LimitOrderBook) Implements Interfaces.IAddInDataApplicationInterface.GetLevel2StreamingSnapShot
            Return Contract.GetLevel2StreamingSnapShot(e)
        End Function

        ''' <summary>
        ''' Start, State, Remove and RemoveAll go through the contract. ContinuousAnalysisExist goes
        ''' by name, so it is the only one of these without the contract's compile-time check.
        ''' </summary>
        Public Function ContinuousAnalysisStart(e As Arguments.ContinuousAnalysisRequest) As Response.GenericResponse(Of Boolean) Implements Interfaces.IAddInDataApplicationInterface.ContinuousAnalysisStart
            Return Contract.ContinuousAnalysisStart(e)
        End Function

        Public Function ContinuousAnalysisState(e As Arguments.ContinuousAnalysisKey) As Response.GenericResponse(Of Arguments.ContinuousAnalysisState) Implements Interfaces.IAddInDataApplicationInterface.ContinuousAnalysisState
            Return Contract.ContinuousAnalysisState(e)
        End Function

        Public Function ContinuousAnalysisExist(e As Arguments.ContinuousAnalysisKey) As Boolean
            ' CBool turns a Nothing result into False, so a missing answer reads as "does not
            ' exist". A non-Boolean result that cannot be converted throws InvalidCastException.
            Return CBool(Host.ContinuousAnalysisExist(e))
        End Function

        Public Function ContinuousAnalysisRemove(e As Arguments.ContinuousAnalysisKey) As Response.GenericResponse(Of Boolean) Implements Interfaces.IAddInDataApplicationInterface.ContinuousAnalysisRemove
            Return Contract.ContinuousAnalysisRemove(e)
        End Function

        Public Function ContinuousAnalysisRemoveAll() As Response.GenericResponse(Of Boolean) Implements Interfaces.IAddInDataApplicationInterface.ContinuousAnalysisRemoveAll
            Return Contract.ContinuousAnalysisRemoveAll()
        End Function

#End Region

#Region "Strategy modules and property extensions"

        Public Function GotoModule(e As InputBase) As Abstracts.MarketConditionStatus Implements Interfaces.IAddInDataApplicationInterface.GotoModule
            Return Contract.GotoModule(e)
        End Function

        Public Function GotoModuleByName(e As Abstracts.Order, ModuleName As String) As Abstracts.MarketConditionStatus Implements Interfaces.IAddInDataApplicationInterface.GotoModuleByName
            Return Contract.GotoModuleByName(e, ModuleName)
        End Function

        Public Function GetChildStrategyOutput(e As InputBase) As Response.GenericResponse(Of OutputBase) Implements Interfaces.IAddInDataApplicationInterface.GetChildStrategyOutput
            Return Contract.GetChildStrategyOutput(e)
        End Function

        ''' <summary>
        ''' The value and the signal are fetched by name, each with its own response type: Double
        ''' for the value and the signal enum for the signal.
        ''' </summary>
        Public Function GetPropertyExtensionOutputValue(e As PropertyExtensionInput) As Response.GenericResponse(Of Double)
            Return CType(Host.GetPropertyExtensionOutputValue(e), Response.GenericResponse(Of Double))
        End Function

        Public Function GetPropertyExtensionOutputSignal(e As PropertyExtensionInput) As Response.GenericResponse(Of SignalOutputItem.EnumSignalType)
            Return CType(Host.GetPropertyExtensionOutputSignal(e), Response.GenericResponse(Of SignalOutputItem.EnumSignalType))
        End Function

#End Region

        ''' <summary>
        ''' Objects kept by key for the life of the program; an entry is reached only with the owner
        ''' that added it.
        ''' </summary>
        Public NotInheritable Class StaticDataStore

            ''' <summary>
            ''' Keys compare with OrdinalIgnoreCase, so Book and BOOK name one entry. The owner, by
            ''' contrast, is compared with VB's = operator in each lookup below.
            ''' </summary>
            Private ReadOnly _Items As New Concurrent.ConcurrentDictionary(Of String, Data.Collections.OwnershipCrendential(Of Object))(StringComparer.OrdinalIgnoreCase)

            Public Function ContainsKey(Key As String, Owner As String) As Boolean
                Dim c As Data.Collections.OwnershipCrendential(Of Object) = Nothing
                ' The Nothing check comes first because ConcurrentDictionary throws
                ' ArgumentNullException for a null key. A missing key and a key held by another
                ' owner both give False.
                Return Key IsNot Nothing AndAlso _Items.TryGetValue(Key, c) AndAlso c.Owner = Owner
            End Function

            ''' <summary>Adds or replaces the entry under Key.</summary>
            Public Sub Add(Key As String, e As Data.Collections.OwnershipCrendential(Of Object))
                ' There is no owner check here: the indexer set overwrites whatever entry is
                ' there, whoever added it. After that, only the new entry's owner can read or
                ' remove it. A Key of Nothing throws ArgumentNullException.
                _Items(Key) = e
            End Sub

            ''' <summary>Removes the entry when Owner owns it; True when it was removed.</summary>
            Public Function Remove(Key As String, Owner As String) As Boolean
                Dim c As Data.Collections.OwnershipCrendential(Of Object) = Nothing
                ' Returns False without removing anything when the key is absent or held by
                ' another owner. Otherwise it returns TryRemove's result, which is False if the
                ' entry was already gone.
                If Not ContainsKey(Key, Owner) Then Return False
                Return _Items.TryRemove(Key, c)
            End Function

            ''' <summary>The object under Key when Owner owns it, else Nothing.</summary>
            Default Public ReadOnly Property Item(Key As String, Owner As String) As Object
                Get
                    Dim c As Data.Collections.OwnershipCrendential(Of Object) = Nothing
                    ' Callers read this as store(key, owner). A wrong owner gets Nothing exactly
                    ' as a missing key does, so callers cannot tell the two cases apart.
                    If Key IsNot Nothing AndAlso _Items.TryGetValue(Key, c) AndAlso c.Owner = Owner Then Return c.Value
                    Return Nothing
                End Get
            End Property

        End Class

    End Class

End Namespace
