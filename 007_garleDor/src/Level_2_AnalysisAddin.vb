' Computes order-book size statistics for a symbol and turns them into signal output. GetData
' checks the input and starts a continuous analysis keyed by the add-in identifier and strategy ID
' when none exists. It then reads the latest result from that analysis's state and tests it
' against the configured range. The background side calls ProcessTask, which fetches one snapshot
' series of books and analyses each input in parallel, writing one nullable decimal per strategy
' ID into the shared state. Analyse combines one or two data points; each comes from GetDataPoint,
' which reduces every book to a size value through GetSideValue.
Imports System.Threading.Tasks
Imports garleDor.Enums
Imports System.Collections.Concurrent
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Response
Imports garleDor.Addin

''' <summary>
''' Observes Level 2 details and provides various methods for book side, level, depth comparative analysis.
''' </summary>
<Serializable>
Public NotInheritable Class Level_2_AnalysisAddin
    Inherits [Addin].QuoteSignalBase
    Implements garleDor.Interfaces.IRequestContinuousAnalysis(Of Level_2_AnalysisInput, Level_2_AnalysisAddinState)


    ''' <summary>
    ''' Built on the first read of AddinInfo and returned unchanged on later reads.
    ''' </summary>
    Private _AddinClassInfo As AddinClassInfo
    ''' <summary>
    ''' Information about the Addin
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo()
                With _AddinClassInfo
                    .Title = "[i] Level 2 Analysis"
                    .Description = "Observes Level 2 details and provides various methods for book side, level, depth comparative analysis."
                    ' Forms part of the continuous-analysis key built in GetData, so changing it
                    ' stores results under a different key from earlier runs.
                    .UniqueGUID = "46589747-16BF-4F76-9D12-FDF046A68D57"
                    .AddinType = AddinClassInfo.EnumAddinType.Research
                    .Released = New Date(2018, 8, 18)
                    .Version = "2.0.0.0"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' Written by every parallel ProcessTask call and read back by GetData through the
    ''' continuous-analysis state; created on first access.
    ''' </summary>
    Private _State As Level_2_AnalysisAddinState
    Public ReadOnly Property State As Level_2_AnalysisAddinState Implements Interfaces.IRequestContinuousAnalysis(Of Level_2_AnalysisInput, Level_2_AnalysisAddinState).State
        Get
            If _State Is Nothing Then
                _State = New Level_2_AnalysisAddinState
            End If
            Return _State
        End Get
     End Property

    ''' <summary>
    ''' The first input's symbol, sample limits and frequency drive a single snapshot request, and
    ''' every input in the dictionary is then analysed against that same series of books.
    ''' </summary>
    Public Sub ProcessTask(Input As ConcurrentDictionary(Of String, [Addin].InputBase)) Implements Interfaces.IRequestContinuousAnalysis(Of Level_2_AnalysisInput, Level_2_AnalysisAddinState).ProcessTask
        ' Count is used as a Boolean: any nonzero count proceeds, and an empty dictionary does
        ' nothing.
        If Input.Count Then
            Dim Item As Level_2_AnalysisInput = Input.First().Value

            ' QueueLimit takes the larger sample setting while Analyse requires the smaller, e.g.
            ' maximum 50 and minimum 20 keep up to 50 books and need at least 20. Frequency is
            ' read as milliseconds, so 500 asks for a snapshot every half second.
            Dim lvl2Data As New Arguments.Level2StreamingSnapShotRequest() With {
                .Symbol = Item.Symbol,
                .PurgeTimeOut = New TimeSpan(0, 30, 0),
                .QueueLimit = Math.Max(Item.Maximum_Samples, Item.Minimum_Samples),
                .Depth = 5,
                .Frequency = New TimeSpan(0, 0, 0, 0, Item.Frequency)}
            Dim result = Item.garleDor.Data.GetLevel2StreamingSnapShot(lvl2Data).ToList()
            ' With no books nothing is written, so GetData keeps its previous result or reports
            ' the state as not ready.
            If (result.Count > 0) Then
                ' Each input's own StrategyID is the key its result is stored under.
                Parallel.ForEach(Input.Select(Function(o) o.Value).ToList(), Sub(i) Me.ProcessTask(i, result, result.LastOrDefault, i.StrategyID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the result under StrategyID even when the analysis failed; the stored value is then
    ''' Nothing and GetData reports that no value is set.
    ''' </summary>
    Public Sub ProcessTask(e As Level_2_AnalysisInput, StreamingSnapShot As List(Of Abstracts.LimitOrderBook), LastItem As Abstracts.LimitOrderBook, StrategyID As String)
        Dim MathMethod = e.Analysis_Type
        Dim value = Analyse(StreamingSnapShot, LastItem, e)
        Dim currentState = State
        If (currentState.Results.ContainsKey(StrategyID)) Then
            ' TryUpdate replaces the entry only if it still equals the value just read; if another
            ' thread changed it in between, this write is dropped.
            currentState.Results.TryUpdate(StrategyID, value.Data, currentState.Results(StrategyID))
        Else
            currentState.Results.TryAdd(StrategyID, value.Data)
        End If
        ' Marks the state as refreshed after each write.
        currentState.TimeStamp()
    End Sub

    ''' <summary>
    ''' Sets Data only for the analysis types listed; any other type returns an empty response
    ''' without errors.
    ''' </summary>
    Private Shared Function Analyse(StreamingSnapShot As List(Of Abstracts.LimitOrderBook), LastItem As Abstracts.LimitOrderBook, e As Level_2_AnalysisInput) As GenericResponse(Of Decimal?)
        Dim Response As New GenericResponse(Of Decimal?)

        Try
            ' Uses the smaller of the two settings, whichever field holds it.
            Dim Minimum = Math.Min(e.Maximum_Samples, e.Minimum_Samples)
            If StreamingSnapShot.Count < Minimum Then
                Response.Errors.Add("Doesn't meet minimum samples of " & Minimum)
                Return Response
            End If
            Select Case e.Analysis_Type
                Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Single_Data_Point
                    ' Returns GetDataPoint's response directly, including its errors.
                    Return GetDataPoint(e, e.Side_Type_1, StreamingSnapShot, Level_2_AnalysisInput.EnumDataPointIndexType.Datapoint_1)
                Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Divided_By_Data_Point_2,
                     Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Minus_Data_Point_2,
                     Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Minus_Data_Point_2_Absolute,
                     Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Plus_Data_Point_2
                    ' Only Data is kept from each data point, so errors from GetDataPoint surface
                    ' here only as the null-value message below.
                    Dim DataPoint_1 = GetDataPoint(e, e.Side_Type_1, StreamingSnapShot, Level_2_AnalysisInput.EnumDataPointIndexType.Datapoint_1).Data
                    Dim DataPoint_2 = GetDataPoint(e, e.Side_Type_2, StreamingSnapShot, Level_2_AnalysisInput.EnumDataPointIndexType.Datapoint_2).Data
                    If DataPoint_1.HasValue AndAlso DataPoint_2.HasValue Then
                        Select Case e.Analysis_Type
                            Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Divided_By_Data_Point_2
                                ' Only a positive denominator is divided, e.g. 6 and 4 give 1.5;
                                ' zero and negative values both add the error.
                                If (DataPoint_2 > 0) Then
                                    Response.Data = DataPoint_1 / DataPoint_2
                                Else
                                    Response.Errors.Add("Denominator is zero " & e.Analysis_Type.ToString())
                                End If
                            Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Minus_Data_Point_2
                                Response.Data = DataPoint_1 - DataPoint_2
                            Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Minus_Data_Point_2_Absolute
                                ' The result does not depend on the order of the two points, e.g.
                                ' 3 and 7 give 4.
                                Response.Data = Math.Abs(DataPoint_1.Value - DataPoint_2.Value)
                            Case Level_2_AnalysisInput.EnumLevel_2_AnalysisTypes.Data_Point_1_Plus_Data_Point_2
                                Response.Data = DataPoint_1 + DataPoint_2
                        End Select
                    Else
                        Response.Errors.Add("One Of the output values is null. " & e.Analysis_Type.ToString())
                    End If
            End Select
        Catch ex As Exception
            Response.Errors.Add(ex)
        End Try

        Return Response
    End Function

    Private Shared Function GetDataPoint(e As Level_2_AnalysisInput, SideType As Abstracts.LOBSide.EnumLOBSideType, Books As IEnumerable(Of Abstracts.LimitOrderBook), datapointindex As Level_2_AnalysisInput.EnumDataPointIndexType) As GenericResponse(Of Decimal?)
        Dim Response As New GenericResponse(Of Decimal?)
        Try
            ' Every selection setting is read for the given data point index, so data points 1 and
            ' 2 can use different book and side settings. The side statistic is converted to
            ' Integer and passed on as the statistic for GetSideValue's CalcAverage.
            Dim Book_Selection_Type = e.GetBooks_Selection_Type(datapointindex), Book_Stats = e.GetBooks_Statistics(datapointindex), Book_Selection_Level = e.GetBooks_Selection_Index(datapointindex), Side_Type = e.GetSide_Level_Type(datapointindex), Side_Level = e.GetSide_Level_Index(datapointindex), Side_Size_Stats As Integer = CInt(e.GetSide_Statistics(datapointindex))
            Select Case Book_Selection_Type
                Case Level_2_AnalysisInput.EnumArrayType.All
                    ' Each book is reduced to one side value, and the book statistic then combines
                    ' those values across all books.
                    Response.Data = DataHelper.CalcAverage(Books.Select(Function(b) GetSideValue(SideType, b, Side_Type, Side_Level, Side_Size_Stats)), Book_Stats)
                Case Level_2_AnalysisInput.EnumArrayType.[Single]
                    ' SingleOrDefault gives 0 for an empty sequence and throws for more than one
                    ' book; that exception is caught and recorded below.
                    Response.Data = Books.Select(Function(b) GetSideValue(SideType, b, Side_Type, Side_Level, Side_Size_Stats)).SingleOrDefault()
            End Select
        Catch ex As Exception
            Response.Errors.Add(ex)
        End Try
        Return Response
    End Function

    ''' <summary>
    ''' Any exception, such as a level index beyond the book's depth, returns 0 instead of an error,
    ''' so a missing level counts as zero size.
    ''' </summary>
    Private Shared Function GetSideValue(SideType As Abstracts.LOBSide.EnumLOBSideType, [Book] As Abstracts.LimitOrderBook, Type As Level_2_AnalysisInput.EnumArrayType, BookIndex As Integer, sideIndex As Integer) As Double
        Try
            If Type = Level_2_AnalysisInput.EnumArrayType.All Then
                ' Combines the sizes of every level on the chosen side, using sideIndex as the
                ' statistic.
                Return DataHelper.CalcAverage([Book].Side(SideType).[Select](Function(s) Convert.ToDouble(s.Size)), sideIndex)
            Else
                ' BookIndex receives the side level index and picks one entry on the side, e.g. 0
                ' for the first level.
                Return Convert.ToDouble([Book].Side(SideType)(BookIndex).Size)
            End If
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads results from the background state, so the call that starts the analysis may report the
    ''' state as not ready.
    ''' </summary>
    Public Function GetData(e As Level_2_AnalysisInput) As QuoteSignalOutput
        Dim Output As New QuoteSignalOutput
        If Not e.IsValid() Then
            ' Replaces earlier errors with the input's own; if validation left none, a generic
            ' message still marks the output as failed.
            Output.Errors.Clear()
            Output.Errors.Add(e.Errors)
            If Not Output.Errors.HasErrors() Then
                Output.Errors.Add("Check input")
            End If
            Return Output
        End If
        ' Appends the symbol once, e.g. "S1" with symbol "MSFT" becomes "S1_MSFT"; the EndsWith
        ' check stops repeated calls from appending it again. The caller's input object is
        ' changed.
        If Not e.StrategyID.EndsWith(e.Symbol) Then
            e.StrategyID = e.StrategyID & "_" & e.Symbol
        End If
        Dim Key As New Arguments.ContinuousAnalysisKey(AddinInfo.UniqueGUID, e.StrategyID)
        If Not e.garleDor.Data.ContinuousAnalysisExist(Key) Then
            ' A new add-in instance is the processor, so its State holds the results rather than
            ' this instance's; GetData reads them through ContinuousAnalysisState.
            Dim Request As New Arguments.ContinuousAnalysisRequest(Key.Key, Key.StrategyID) With {.Processor = New Level_2_AnalysisAddin()}
            Request.Input.TryAdd(e.StrategyID, e)
            e.garleDor.Data.ContinuousAnalysisStart(Request)
        End If
        Dim state = e.garleDor.Data.ContinuousAnalysisState(Key)
        If state.Errors.HasErrors() Then
            Output.Errors.Add(state.Errors)
        ElseIf state.Data IsNot Nothing AndAlso DirectCast(state.Data, Level_2_AnalysisAddinState).Results.ContainsKey(e.StrategyID) Then

            Dim Result As Decimal? = DirectCast(state.Data, Level_2_AnalysisAddinState).Results(e.StrategyID)
            If Result.HasValue Then
                ' CompareValues applies the input's operator with one or two bounds; only a
                ' passing value yields a signal item carrying the result.
                If CompareValues(Result.Value, e.Operator, e.Value_1, e.Value_2) Then
                    Output.Data = New QuoteSignalOutputItem(e.Signals)
                    Output.Data.Value = Result.Value
                Else
                    Output.Errors.Add("No value within range for " & e.Analysis_Type.ToString() & " -value " & Result)
                End If
            Else
                Output.Errors.Add("No value set for " & e.Analysis_Type.ToString())
            End If
        Else
            Output.Errors.Add("result state not ready " & e.Analysis_Type.ToString())
        End If
        Return Output
    End Function
End Class
