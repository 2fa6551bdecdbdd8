' Steps through every combination of the enabled optimization settings like an odometer, where the
' last setting advances first and a completed setting carries into the one before it. Call Add for
' each setting, then Initialize, then IncrementFactorials until IsComplete is true. Initialize
' sets TotalExperiments by running the same stepping on copies, so the live indexes stay
' untouched. The loop-state string saves and restores the current position.
Imports garleDor
Imports garleDor.Abstracts

Namespace Global.A
Friend Class OptimizationManager 'Management Class
    Private Property Items As New List(Of OptimizationSetting)
    Property TotalExperiments As Decimal
    Property CurrentExperiment As Decimal

    Friend Sub Add(value As OptimizationSetting)
        If value.HasSettingsAndEnabled Then
            ' Stores the result of Copy rather than the caller's instance; settings without
            ' settings or not enabled are dropped.
            Items.Add(DirectCast(value.Copy, OptimizationSetting))
        End If
    End Sub

    Friend Function IsComplete() As Boolean
        If Items.Count = 0 Then Return True
        ' Only the first setting decides completion, because it completes only after every later
        ' setting has carried into it.
        Return Items(0).IsComplete
    End Function

    Friend Sub ResetIndexes()
        CurrentExperiment = 0
        Items.ForEach(Sub(o) o.ResetIndex())
    End Sub

    Friend Sub Initialize()
        TotalExperiments = GetSumFactorials()
        CurrentExperiment = 0
        Items.ForEach(Sub(o) o.Initialize())
    End Sub

    Public Sub IncrementFactorials()
        Me.CurrentExperiment += 1
        ' Advances from the last setting backwards and stops at the first one that is not yet
        ' complete. If even the first setting completes, it returns before any reset, so
        ' IsComplete stays true.
        For i As Integer = Items.Count - 1 To 0 Step -1
            Dim current As OptimizationSetting = Items(i)
            current.IncrementFactorial()
            If current.IsComplete = False Then Exit For
            If i = 0 Then Return 'this means all reset
        Next
        ' Completed settings after the carry point restart from their first value.
        Items.Where(Function(o) o.IsComplete).ToList.ForEach(Sub(p) p.ResetIndex)
    End Sub

    Public Function GetSumFactorials() As Decimal
        If Items.Count = 0 Then Return 0
        Dim Experiments As Decimal
        Dim Count As Integer
        Dim CurrentOptSetting As OptimizationSetting
        Dim Current As Integer

        ' Works on copies so that counting leaves the live items' indexes unchanged.
        Dim TempAlle = New List(Of OptimizationSetting)
        For Each item In Me.Items
            TempAlle.Add(DirectCast(item.Copy, OptimizationSetting))
        Next
        Dim temp = TempAlle.ToList
        temp.ForEach(Sub(p) p.ResetIndex)

        Count = TempAlle.Count - 1
        Dim Completed = False
        Current = 0
        Do Until Completed
            Experiments += 1
            For idx As Integer = Count To 0 Step -1
                CurrentOptSetting = TempAlle(idx)
                CurrentOptSetting.IncrementFactorial()
                If CurrentOptSetting.IsComplete = False Then Exit For
                If idx = 0 Then
                    Exit Do 'this means all reset
                End If
            Next

            TempAlle.Where(Function(o) o.IsComplete).ToList.ForEach(Sub(p) p.ResetIndex)
        Loop
        CurrentOptSetting = Nothing
        TempAlle.Clear()
        TempAlle = Nothing

        Return Experiments
    End Function

    Public Sub Clear()
        Items.Clear()
    End Sub

    Public Function GetCurrentLoopState() As String
        If Me.Items.Count = 0 Then Return Nothing
        ' Indexes 2, 0 and 1 give "2.0.1".
        Return String.Join(".", Me.Items.Select(Function(o) CStr(o.CurrentIndex)).ToArray)
    End Function

    Public Function Exist() As Boolean
        Return Me.Items.Count > 0
    End Function

    Public Function GetSetting(SettingGUID As String, PropertyName As String) As OptimizationSetting
        Return Items.Where(Function(o) o IsNot Nothing AndAlso o.ItemGUID = SettingGUID AndAlso o.PropertyName = PropertyName).FirstOrDefault
    End Function

    Public Function GetPercentageComplete() As Decimal
        If Me.TotalExperiments = 0 Then Return 0
        ' For example, 3 of 12 experiments gives 0.25, a fraction rather than a percent.
        Return CurrentExperiment / Me.TotalExperiments
    End Function

    Public Sub SetStateFromLoopState(e As String)
        If e Is Nothing Then Return
        Dim strArr = e.Split("."c).ToList
        For idx As Integer = 0 To strArr.Count - 1
            ' Each dot-separated part sets the index of the item at the same position.
            Items(idx).CurrentIndex = CInt(strArr(idx))
        Next
    End Sub
End Class
End Namespace
