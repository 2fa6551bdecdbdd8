' Keeps a Level 1 quote analysis running for each strategy and turns its latest value into a
' signal. GetData checks the input and makes the strategy ID specific to the symbol. If nothing is
' running under a key made from the add-in GUID and that ID, it registers a new processor instance
' with the data service. It then reads the shared state back and tests the stored value against
' the operator range. ProcessTask fetches one Level 1 snapshot for the first input's symbol and
' evaluates every registered input against it in parallel through GetVectorAnalysis. It stores
' each result in State.Results under the input's strategy ID.
Imports garleDor.Response
Imports garleDor.Arguments
Imports garleDor.Addin
Imports garleDor.Interfaces

'********************************************************************************************************************
'
'
' This is a working filter that was used internally to achieve a result.
' Please review the next filter example Quote_Vector.vb.  It is more detailed and I would suggest
' copying that file to get started.
'
'
'********************************************************************************************************************
<Serializable()>
Public NotInheritable Class Level_1_AnalysisAddin
    Inherits QuoteSignalBase
    Implements IRequestContinuousAnalysis(Of Level_1_AnalysisInput, Level_1_AnalysisAddinState)

    ''' <summary>
    ''' Add-in metadata is built on the first access to AddinInfo and cached after that. Its
    ''' UniqueGUID also forms part of the continuous analysis key in GetData.
    ''' </summary>
    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Level 1 Analysis"
                    .Description = "Observes Level 1 data details historically."
                    .UniqueGUID = "02F15A21-D0F6-428B-9D12-813FB4CAB39D"
                    .AddinType = AddinClassInfo.EnumAddinType.COMPONENT
                    .Released = New Date(2018, 8, 18)
                    .Version = "2.0.0.0"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' State is created lazily. ProcessTask writes into it from parallel workers, while GetData
    ''' reads results through the data service rather than from this instance.
    ''' </summary>
    Private _State As Level_1_AnalysisAddinState
    Public Shadows ReadOnly Property State As Level_1_AnalysisAddinState Implements IRequestContinuousAnalysis(Of Level_1_AnalysisInput, Level_1_AnalysisAddinState).State
        Get
            If _State Is Nothing Then _State = New Level_1_AnalysisAddinState()
            Return _State
        End Get
    End Property

    Public Sub ProcessTask(Input As Concurrent.ConcurrentDictionary(Of String, InputBase)) Implements IRequestContinuousAnalysis(Of Level_1_AnalysisInput, Level_1_AnalysisAddinState).ProcessTask
        ' With no inputs there is no symbol to query, so nothing runs and existing results stay as
        ' they are.
        If Input.Count = 0 Then Exit Sub
        ' The snapshot request is built only from the first input, so every input in the
        ' dictionary is evaluated against that input's symbol and sample limits.
        Dim e As Level_1_AnalysisInput = Input.First().Value

        Dim req As New Level1StreamingSnapShotRequest
        req.Symbol = e.Symbol
        req.PurgeTimeOut = TimeSpan.FromMinutes(30)
        ' The queue holds as many quotes as the larger sample setting. For example, a minimum of
        ' 20 and a maximum of 50 gives a queue limit of 50.
        req.QueueLimit = Math.Max(e.Maximum_Samples, e.Minimum_Samples)
        Dim Level1StreamingSnapShot As List(Of Abstracts.Level1Quote) = e.garleDor.Data.GetLevel1StreamingSnapShot(req).ToList


        ' An empty snapshot leaves the previous results untouched.
        If Level1StreamingSnapShot.Count <= 0 Then Exit Sub

        'Process each strategyID
        Dim tasks = Input.Select(Function(o) o.Value).ToList()

        ' All workers share one quote list and one last quote and only read them. Each worker
        ' writes the entry for its own StrategyID.
        Parallel.ForEach(tasks, Sub(i)
                                    ProcessTask(i, Level1StreamingSnapShot, Level1StreamingSnapShot.LastOrDefault(), i.StrategyID)
                                End Sub)


    End Sub

    Public Sub ProcessTask(e As Level_1_AnalysisInput, Level1StreamingSnapShot As List(Of Abstracts.Level1Quote), LastItem As Abstracts.Level1Quote, StrategyID As String)
        Dim AnalysisType As EnumLevel_1_AnalysisTypes = e.AnalysisType
        ' A Nothing result is stored as it is; this happens with too few samples, a zero divisor
        ' or any exception. GetData later reports it as "No value set".
        Dim currentVal As Decimal? = GetVectorAnalysis(Level1StreamingSnapShot, LastItem, e)

        With State
            If .Results.ContainsKey(StrategyID) Then
                ' TryUpdate replaces the entry only if it still holds the value just read. There
                ' is one entry per strategy, so repeated runs overwrite it rather than accumulate.
                .Results.TryUpdate(StrategyID, currentVal, .Results(StrategyID))
            Else
                .Results.TryAdd(StrategyID, currentVal)
            End If
            .TimeStamp()
        End With
    End Sub

    Private Shared Function GetVectorAnalysis(Level1StreamingSnapShot As List(Of Abstracts.Level1Quote),
                                              LastItem As Abstracts.Level1Quote,
                                              e As Level_1_AnalysisInput) As Decimal?

        Try
            ' The guard uses the smaller sample setting. With a minimum of 20 and a maximum of 50,
            ' at least 20 quotes are needed, while the queue keeps up to 50.
            If Level1StreamingSnapShot.Count < Math.Min(e.Maximum_Samples, e.Minimum_Samples) Then Return Nothing

            Select Case e.AnalysisType
                Case EnumLevel_1_AnalysisTypes.Data_Point_1_Divided_By_Data_Point_2
                    Dim Value1 As Decimal
                    ' With averaging on, Data_Point_1 is averaged over the whole snapshot using
                    ' Math_Average_Type_1. Otherwise only the newest quote's value is used. Value2
                    ' below follows the same rule with the second settings.
                    If e.Apply_Math_Average_1 = True Then
                        Value1 = DataHelper.CalcAverage(Level1StreamingSnapShot.Select(Function(p) CDbl(p.GetDatapoint(e.Data_Point_1).Value)).ToList(), e.Math_Average_Type_1)
                    Else
                        Value1 = LastItem.GetDatapoint(e.Data_Point_1).Value
                    End If

                    Dim Value2 As Decimal
                    If e.Apply_Math_Average_2 = True Then
                        Value2 = DataHelper.CalcAverage(Level1StreamingSnapShot.Select(Function(p) CDbl(p.GetDatapoint(e.Data_Point_2).Value)).ToList(), e.Math_Average_Type_2)
                    Else
                        Value2 = LastItem.GetDatapoint(e.Data_Point_2).Value
                    End If

                    ' A zero divisor returns Nothing instead of throwing. For example, 10 over 4
                    ' gives 2.5, and 10 over 0 gives Nothing.
                    If Value2 = Decimal.Zero Then Return Nothing
                    Return (Value1 / Value2)


                Case EnumLevel_1_AnalysisTypes.Curent_To_Previous
                    Dim CurrentType As Abstracts.Level1Quote.EnumLevel_1_DataPointType = e.Data_Point_1
                    Dim i As Integer
                    Dim PreviousItem As Abstracts.Level1Quote
                    ' Skip(1) pairs each quote with the one before it through the counter i. This
                    ' works because ToList walks the sequence once, in order. For values 5, 7 and
                    ' 4, Difference gives 2 and -3, and Absolute_Difference gives 2 and 3.
                    Dim l1 = Level1StreamingSnapShot.Skip(1).Select(Function(p)
                                                                        i += 1
                                                                        PreviousItem = Level1StreamingSnapShot(i - 1)
                                                                        ' If Curent_To_Previous_Type matches neither case,
                                                                        ' the vector stays zero.
                                                                        Dim Vector As Decimal

                                                                        Select Case e.Curent_To_Previous_Type
                                                                            Case EnumCurent_To_Previous.Absolute_Difference
                                                                                Vector = Math.Abs(p.GetDatapoint(CurrentType).Value - PreviousItem.GetDatapoint(CurrentType).Value)
                                                                            Case EnumCurent_To_Previous.Difference
                                                                                Vector = (p.GetDatapoint(CurrentType).Value - PreviousItem.GetDatapoint(CurrentType).Value)
                                                                        End Select

                                                                        Return Vector
                                                                    End Function).ToList()


                    ' Averaging applies to the list of differences. Without it, only the newest
                    ' pair's difference is returned.
                    If e.Apply_Math_Average_1 = True Then
                        Return DataHelper.CalcAverage(l1.Select(Function(v) CDbl(v)), e.Math_Average_Type_1)
                    Else
                        Return l1.LastOrDefault()
                    End If

                Case EnumLevel_1_AnalysisTypes.Single_Data_Point
                    ' Single_Data_Point ignores the averaging settings and reads only the newest
                    ' quote.
                    Return LastItem.GetDatapoint(e.Data_Point_1)

            End Select
        Catch ex As Exception
        End Try
        ' Any exception caught above also ends here, so a failed analysis yields Nothing.
        Return Nothing

    End Function


    ''' <summary>
    ''' Check final results here.
    ''' continuous data step calls ProcessTask()
    ''' </summary>
    Public Function GetData(ByVal e As Level_1_AnalysisInput) As Addin.QuoteSignalOutput
        Dim res As New Addin.QuoteSignalOutput

        ' On invalid input, the input's own errors are returned. A generic message is added only
        ' if those errors are empty.
        If Not e.IsValid() Then
            res.Errors.Clear()
            res.Errors.Add(e.Errors)
            If Not res.Errors.HasErrors Then
                res.Errors.Add("Check input")
            End If
            Return res
        End If
        ' For example, "S1" with symbol "ABC" becomes "S1_ABC". The EndsWith check stops repeated
        ' calls from appending again. The same strategy on different symbols gets separate keys
        ' and results.
        If e.StrategyID.EndsWith(e.Symbol) = False Then e.StrategyID &= "_" & e.Symbol


        Dim ContinuousAnalysisKey As New ContinuousAnalysisKey(AddinInfo.UniqueGUID, e.StrategyID)

        ' Each key is started once only. The processor is a new instance, and the input is stored
        ' under the adjusted ID, so ProcessTask writes to the same entry that GetData reads.
        If e.garleDor.Data.ContinuousAnalysisExist(ContinuousAnalysisKey) = False Then
            Dim req As New ContinuousAnalysisRequest(ContinuousAnalysisKey.Key, ContinuousAnalysisKey.StrategyID)
            req.Processor = New Level_1_AnalysisAddin
            req.Input.TryAdd(e.StrategyID, e)
            e.garleDor.Data.ContinuousAnalysisStart(req)
        End If

        'Returns current value of the analysis.
        'The processor can be called elsewhere and still populate the same results.
        Dim GR As GenericResponse(Of ContinuousAnalysisState) = e.garleDor.Data.ContinuousAnalysisState(ContinuousAnalysisKey)

        If GR.Errors.HasErrors Then
            res.Errors.Add(GR.Errors)
        Else
            ' The state is cast to this add-in's state type. A missing entry means ProcessTask has
            ' not yet produced a value for this strategy.
            If GR.Data IsNot Nothing AndAlso DirectCast(GR.Data, Level_1_AnalysisAddinState).Results.ContainsKey(e.StrategyID) Then
                Dim val As Decimal? = (DirectCast(GR.Data, Level_1_AnalysisAddinState)).Results(e.StrategyID)
                If val.HasValue Then
                    ' The value is tested against the operator and Value_1/Value_2. On a match,
                    ' the output carries the configured signals and the value itself.
                    If Abstracts.CommonShared.CompareValues(val.Value, e.Operator, e.Value_1, e.Value_2) = True Then
                        res.Data = New Addin.QuoteSignalOutputItem(e.Signals)
                        res.Data.Value = val.Value
                    Else
                        res.Errors.Add("No value within range for " & e.AnalysisType.ToString() & " -value " & If(val.HasValue, val.GetValueOrDefault, Nothing))
                    End If
                Else
                    res.Errors.Add("No value set for " & e.AnalysisType.ToString())
                End If
            Else
                res.Errors.Add("result state not ready " & e.AnalysisType.ToString())
            End If
        End If

        Return res
    End Function

End Class
