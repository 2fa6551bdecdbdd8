Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Core
Imports Xunit

Namespace ConditionAddins

    ''' <summary>The program's candles as an add-in's connection reaches them (Master.Applications.Data.OHLC).</summary>
    Public Class BarsData
        ''' <summary>
        ''' Tests add their bars straight into this chain, and OHLC returns it whatever symbol,
        ''' interval or span is asked for.
        ''' </summary>
        Public Property Bars As New Global.garleDor.Data.HistoricalDataPointChain
        Public Function OHLC(Symbol As String, Interval As Object, Span As Object) As Global.garleDor.Data.HistoricalDataPointChain
            Return Bars
        End Function
    End Class
    Public Class BarsApplications
        Public ReadOnly Property Data As New BarsData
    End Class
    ''' <summary>
    ''' Gives AddInConnection the Applications.Data path and a DataSourceContext; both are made once
    ''' per instance, so bars added through Applications.Data.Bars are the bars OHLC returns.
    ''' </summary>
    Public Class BarsMaster
        Public ReadOnly Property Applications As New BarsApplications
        Public Property DataSourceContext As New Global.garleDor.Data.DataSourceContext
    End Class

    ''' <summary>A test that holds or fails as told, with the weight a data miner gives it.</summary>
    <Serializable> Friend Class AnswerInput : Inherits InputBase
        Public Property Holds As Boolean
    End Class
    Friend Class Answer
        ''' <summary>
        ''' There is no error when Holds is True and one when it is False, and the condition built
        ''' on it holds or fails accordingly.
        ''' </summary>
        Public Function GetData(e As AnswerInput) As StrategyUtilityOutput
            Dim r As New StrategyUtilityOutput
            If Not e.Holds Then r.Errors.Add("not met")
            Return r
        End Function
    End Class

    ''' <summary>A signal add-in that fires one signal of the input's type at the input's time.</summary>
    <Serializable> Friend Class BarSignalInput : Inherits InputBase : Implements Global.garleDor.Interfaces.IAddinInputSignals
        Public Property FiredAt As Date
        Public Property Fired As SignalOutputItem.EnumSignalType
        ''' <summary>
        ''' Fired is the type the add-in emits and Signals the type the condition asks for through
        ''' IAddinInputSignals; the tests set them apart to make a mismatch.
        ''' </summary>
        Public Property Signals As SignalOutputItem.EnumSignalType Implements Global.garleDor.Interfaces.IAddinInputSignals.Signals
    End Class
    Friend Class BarSignal
        Public Function GetData(e As BarSignalInput) As SignalOutput
            Dim r As New SignalOutput
            ' One signal with value 10, at FiredAt, of type Fired.
            r.Add(New SignalOutputItem(10D, e.FiredAt, e.Fired))
            Return r
        End Function
    End Class

    ''' <summary>A technical whose latest value is its input's Level.</summary>
    <Serializable> Friend Class LevelInput : Inherits InputIndicatorBase
        Public Property Level As Double
    End Class
    Friend Class Level
        Public Function GetData(e As LevelInput) As TechnicalOutput
            Dim r As New TechnicalOutput
            r.Data.Add(New TechnicalDataChain("Level"))
            ' One chain named Level with one item: the input's Level, stamped with the current
            ' time.
            r.Data(0).Data.Add(New TechnicalOutputItem(e.Level, Now))
            Return r
        End Function
    End Class

    ''' <summary>Conditions that run add-ins, through the condition engine (ConditionApplication, StrategyApplication, FormulasApplication).</summary>
    Public Class ConditionAddinTests

        Private Shared Function Run(m As MasterApplication, c As MarketCondition) As MarketConditionStatus
            ' Wraps the one condition in a request with every other argument left as Nothing.
            Return m.Applications.Conditions.GetConditionStatus(New MarketConditonRequestArgument(New MarketCondition() {c}, Nothing, Nothing, Nothing, Nothing))
        End Function

        Private Shared Function AddinCondition(t As AddinClassInfo.EnumAddinType, Solution As Object, Input As InputBase, Optional Bars As BarsMaster = Nothing) As MarketCondition
            ' Each input gets its connection here, to the given bars or to a new empty BarsMaster.
            Input.garleDor = New AddInConnection(If(Bars, New BarsMaster))
            Return New MarketCondition With {.ConditionType = MarketCondition.GetConditionType(t), .Addin = New AddinClassInfo With {.AddinType = t}, .AddinSolution = Solution, .Input = Input}
        End Function

        <Fact>
        Public Sub ADataMinerWeighsItsChildrensResults()
            Dim vote = AddinCondition(AddinClassInfo.EnumAddinType.DataMiners, New Weighted_Strategies, New Weighted_StrategiesInput)
            ' The heavy test has weight 3 against the light test's default, and in both runs below
            ' the result follows the heavy test, whichever way the light one goes.
            Dim heavy As New AnswerInput With {.Holds = True, .Addin_Weighting = 3D}, light As New AnswerInput With {.Holds = False}
            vote.Add(AddinCondition(AddinClassInfo.EnumAddinType.Utility, New Answer, heavy))
            vote.Add(AddinCondition(AddinClassInfo.EnumAddinType.Utility, New Answer, light))
            Dim m = NewMaster()
            Assert.True(Run(m, vote).Valid)
            heavy.Holds = False : light.Holds = True
            Assert.False(Run(m, vote).Valid)
            ' The failure reason is left on the parent condition's Errors after Run.
            Assert.Contains("Weighted target value not met.", vote.Errors.Select(Function(x) x.Problem))
        End Sub

        <Fact>
        Public Sub ASignalConditionHoldsOnlyWithItsSignalOnTheLatestBar()
            Dim bars As New BarsMaster
            Dim open = New Date(2026, 3, 2, 9, 30, 0)
            bars.Applications.Data.Bars.Data.Add(New Global.garleDor.Data.HistoricalDataPoint With {.Date = open})
            bars.Applications.Data.Bars.Data.Add(New Global.garleDor.Data.HistoricalDataPoint With {.Date = open.AddMinutes(5)})
            ' The signal first fires at 9:30, on the earlier of the two bars, and the run fails;
            ' moved to 9:35, the latest bar, it holds, and asking for Sell while Buy fires fails
            ' again.
            Dim i As New BarSignalInput With {.FiredAt = open, .Fired = SignalOutputItem.EnumSignalType.Buy, .Signals = SignalOutputItem.EnumSignalType.Buy}
            Dim c = AddinCondition(AddinClassInfo.EnumAddinType.Signals, New BarSignal, i, bars)
            Dim m = NewMaster()
            Assert.False(Run(m, c).Valid)
            i.FiredAt = open.AddMinutes(5)
            Assert.True(Run(m, c).Valid)
            i.Signals = SignalOutputItem.EnumSignalType.Sell
            Assert.False(Run(m, c).Valid)
        End Sub

        <Fact>
        Public Sub AFormulaComesBackWithItsVariablesAndTheirValuesFillItsScript()
            ' Path and class name point at Level in this test assembly, so the engine loads the
            ' variable's add-in from that file.
            Dim info As New AddinClassInfo With {.AddinType = AddinClassInfo.EnumAddinType.Technicals, .Path = GetType(Level).Assembly.Location, .FullNameSpaceClassName = GetType(Level).FullName}
            Dim f As New MarketCondition With {.ConditionType = MarketCondition.EnumConditionTypes.FormulaConditionType}
            f.Formula.Formula = "a * 2"
            f.Formula.Items.Add(New MarketCondition With {.Addin = info, .Input = New LevelInput With {.Level = 12, ._Formula_Variable = "a"}})

            ' Save, and the constructor that reads its result, must keep the formula text and the
            ' variable name on its input.
            Dim back As New MarketCondition(f.Save)
            Assert.Equal("a * 2", back.Formula.Formula)
            Dim v = back.Formula.Items.Single
            Assert.Equal("a", CType(v.Input, LevelInput)._Formula_Variable)
            ' The reloaded input gets a connection before the engine runs it.
            v.Input.garleDor = New AddInConnection(New BarsMaster)

            ' The variable's add-in is loaded from its file and run; Mono has no VB compiler (vbnc) for
            ' the script the formula becomes, so the test stops at the script.
            Dim script = NewMaster().Applications.Formulas.ToScript(back.Formula, Nothing, New MarketConditonRequestArgument(back.Formula.Items, Nothing, Nothing, Nothing, Nothing))
            Assert.False(script.Errors.HasErrors)
            ' The variable's value, Level's 12, is declared as a Double named a, and the formula
            ' text is wrapped in the return.
            Assert.Contains("Dim a as Double = 12", script.Code)
            Assert.Contains("return ( a * 2 )", script.Code)
        End Sub

    End Class

End Namespace
