' Turns a pairs analysis into signal points. GetData forwards to GetDataShared, which checks the
' input, forces a zero offset, runs PairsAnalysis, and takes its first two chains as primary and
' secondary. For each bar it compares the primary value to either Value_1 or an average over a
' selection of primary data. When the comparison holds, it emits a signal at the secondary item's
' value and date. AddinInfo is built lazily and cached.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Addin


Public NotInheritable Class PairsAnalysisSignal
    Inherits LocalSignalBase

#Region "IAddinClassInfo Implementation"

    Private _AddinInfo As AddinClassInfo
    ''' <summary>
    ''' Created on first read and reused afterwards.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New AddinClassInfo
                With _AddinInfo
                    .Title = "[i] Pairs Analysis Signal"
                    .Description = "Provides price comparison between assets as percentage difference values. The current percentage difference is compared to fixed or population percentage difference to yield the specified signal"
                    .UniqueGUID = "83A047F4-F5AF-4F4A-90E1-644719C246B6"
                    .Tag = ""
                    .UpdateURLFolder = "http://www.vendor.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.Overlay
                    .AddinType = AddinClassInfo.EnumAddinType.SignalProvider
                    .Released = #10/3/2017#
                    .Version = "1.0"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property
#End Region

#Region "Interface Implementation"
    Public Function GetData(e As PairsAnalysisSignalInput) As SignalOutput
        Return GetDataShared(e)
    End Function
#End Region

    Friend Shared Function GetDataShared(e As PairsAnalysisSignalInput) As SignalOutput
        Dim _SignalOutput As New SignalOutput

        If Not e.IsValid() Then
            _SignalOutput.Errors.Add(e.Errors)
            Return _SignalOutput
        End If

        ' Overwrites Offset_Type on e before it is passed to PairsAnalysis, whatever value the
        ' caller set.
        e.Offset_Type = PairsAnalysisInput.EnumOffsetType.Zero

        Dim _PairsTechnicalOutput As TechnicalOutput = PairsAnalysis.GetDataShared(e)
        If _PairsTechnicalOutput.Errors.HasErrors Then
            _SignalOutput.Errors.Add(_PairsTechnicalOutput.Errors)
            Return _SignalOutput
        End If

        ' Assumes the analysis output holds at least two chains, with index 0 as primary and index
        ' 1 as secondary.
        Dim _Primary As TechnicalDataChain = _PairsTechnicalOutput.Data(0)
        Dim _Secondary As TechnicalDataChain = _PairsTechnicalOutput.Data(1)

        ' The loop bound comes from the primary chain, while the secondary chain is read at the
        ' same index, so it must have at least as many items.
        Dim l As Integer = _Primary.Data.Count - 1

        Dim _CompDataTemp As New List(Of TechnicalOutputItem)
        Dim _CompData As TechnicalOutputItem
        Dim _ValueData As TechnicalOutputItem
        ' Holds the fixed threshold; in population mode it is replaced on every bar.
        Dim v1 As Decimal = e.Value_1

        Dim _CompType As PairsAnalysisSignalInput.EnumCompareType = e.Compare_Type

        For i As Integer = 0 To l
            _CompData = _Secondary.Data(i)
            _ValueData = _Primary.Data(i)

            ' A bar missing from either chain yields no signal.
            If _CompData Is Nothing OrElse _ValueData Is Nothing Then Continue For

            ' Any Compare_Type other than these two matches no case, so the output stays empty.
            Select Case _CompType
                Case PairsAnalysisSignalInput.EnumCompareType.Current_Value_To_Population
                    ' Takes the selection data from the primary chain at bar i; an empty selection
                    ' yields no signal for that bar.
                    _CompDataTemp = DataHelper.GetSelectionData(e, _Primary, i)
                    If _CompDataTemp.Count <= 0 Then Continue For
                    v1 = DataHelper.CalcAverage(_CompDataTemp.Select(Function(s) Convert.ToDouble(s.Value)).ToList, e.Population_Calculation)

                    If Abstracts.CommonShared.CompareValues(_ValueData.Value, e.Operator, v1) Then
                        ' The signal takes the secondary item's value and date, although the
                        ' comparison used the primary value.
                        _SignalOutput.Data.Add(New SignalOutputItem(_CompData.Value, _CompData.Date, e.Signals))
                    End If

                Case PairsAnalysisSignalInput.EnumCompareType.Current_Value_To_Fixed_Value
                    ' Example: with Value_1 = 2.5 and an operator meaning greater-than, a primary
                    ' value of 3.1 emits a signal and 2.0 does not.
                    If Abstracts.CommonShared.CompareValues(_ValueData.Value, e.Operator, v1) Then
                        _SignalOutput.Data.Add(New SignalOutputItem(_CompData.Value, _CompData.Date, e.Signals))
                    End If
            End Select
        Next

        Return _SignalOutput
    End Function

End Class
