' Declares the data calls an add-in makes into the running program: candle history and average
' true range, continuous-analysis jobs, streaming Level 1 and Level 2 snapshots, and moves between
' strategy modules.
Namespace Interfaces

    ''' <summary>
    ''' The data services the running program offers add-ins; 008's DataApplication implements it.
    ''' </summary>
    Public Interface IAddInDataApplicationInterface

        Function OHLC(e As Addin.TriggerInput) As Data.HistoricalDataPointChain
        Function GetATRPreviousTradingDay(e As Data.AverageTrueRangeRequest) As Data.AverageTrueRange
        ''' <summary>
        ''' A job started here is then read and removed through the ContinuousAnalysisKey taken by
        ''' the next two calls.
        ''' </summary>
        Function ContinuousAnalysisStart(e As Arguments.ContinuousAnalysisRequest) As Response.GenericResponse(Of Boolean)
        Function ContinuousAnalysisState(e As Arguments.ContinuousAnalysisKey) As Response.GenericResponse(Of Arguments.ContinuousAnalysisState)
        Function ContinuousAnalysisRemove(e As Arguments.ContinuousAnalysisKey) As Response.GenericResponse(Of Boolean)
        Function ContinuousAnalysisRemoveAll() As Response.GenericResponse(Of Boolean)
        Function GetLevel1StreamingSnapShot(e As Arguments.Level1StreamingSnapShotRequest) As Data.LimitedConcurrentQueue(Of Abstracts.Level1Quote)
        Function GetLevel2StreamingSnapShot(e As Arguments.Level2StreamingSnapShotRequest) As Data.LimitedConcurrentQueue(Of Abstracts.LimitOrderBook)
        ''' <summary>
        ''' Each of the next two calls picks the target module in its own way: one from an input,
        ''' the other from an order and a module name.
        ''' </summary>
        Function GotoModule(e As Addin.InputBase) As Abstracts.MarketConditionStatus
        Function GotoModuleByName(e As Abstracts.Order, ModuleName As String) As Abstracts.MarketConditionStatus
        Function GetChildStrategyOutput(e As Addin.InputBase) As Response.GenericResponse(Of Addin.OutputBase)
    End Interface

End Namespace
