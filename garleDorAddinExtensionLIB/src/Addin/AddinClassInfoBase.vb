Namespace Addin

    ''' <summary>
    ''' The catalogue entry of an add-in: what it is (AddinType, ChartType), who it is (UniqueGUID,
    ''' Title, Version) and where it came from. The host files each add-in under its AddinType, one
    ''' list per bucket; the other names of EnumAddinType that add-ins use are aliases of those buckets
    ''' (same value), so every add-in lands in a list the program shows.
    ''' </summary>
    <Serializable()> Public Class AddinClassInfoBase : Inherits Abstracts.SuperSubBaseAbstract

        ''' <summary>
        ''' The nineteen names from None to Box are the distinct buckets, valued 0 to 18. Every
        ''' later name reuses one of those values, so parsing "Indicator" yields 12, the same value
        ''' as Signals, and compares equal to it. When several names share a value, .NET does not
        ''' say which of them ToString or Enum.GetName returns.
        ''' </summary>
        Public Enum EnumAddinType
            None = 0
            AnalysisWindow = 1
            DataMiner = 2
            CustomWindow = 3
            PropertyExtension = 4
            CandleStickPatternBuilder = 5
            FinancialModelSolution = 6
            ProgramAddin = 7
            QuoteSignalsGenerator = 8
            ScannerProvider = 9
            OnDemandDataProvider = 10
            PriceLevelsProvider = 11
            Signals = 12
            SymbolSelector = 13
            Technicals = 14
            Triggers = 15
            Utility = 16
            ChartPatterns = 17
            Box = 18

            ''' <summary>
            ''' Each alias takes a bucket's value and adds no new one. Similar names can land far
            ''' apart: Strategy becomes QuoteSignalsGenerator (8), while Strategies becomes Utility
            ''' (16). Leading digits in a name are not its value:
            ''' _2_Actuator_AnalysisWindowProvider_ToolAtOnce is ScannerProvider (9), and
            ''' _8_AnalysisStrategyOptimizations is AnalysisWindow (1).
            ''' </summary>
            Analysis = AnalysisWindow
            Analysis_Window = AnalysisWindow
            _2_Actuator_AnalysisWindowProvider_ToolAtOnce = ScannerProvider
            _8_AnalysisStrategyOptimizations = AnalysisWindow
            DataMiners = DataMiner
            Win_Form = CustomWindow
            Platform_Window_Content = CustomWindow
            Property_Extension = PropertyExtension
            MathematicalPropertyAdjust = PropertyExtension
            CandlePattern = CandleStickPatternBuilder
            Pattern_Recognition = CandleStickPatternBuilder
            Helper_Add_In = ProgramAddin
            QuoteSignal = QuoteSignalsGenerator
            QuoteSignals = QuoteSignalsGenerator
            Quote_Signal = QuoteSignalsGenerator
            COMPONENT = QuoteSignalsGenerator
            TechnicalSignal = QuoteSignalsGenerator
            Strategy = QuoteSignalsGenerator
            ScannerDirectoryService = ScannerProvider
            DataProviderAddin = OnDemandDataProvider
            PriceLevels = PriceLevelsProvider
            Price_Level_Data = PriceLevelsProvider
            Signal = Signals
            Strategy_Signal = Signals
            Signal_Addin = Signals
            Signal_Strategy = Signals
            SignalOrCriteria = Signals
            SignalProvider = Signals
            LocalSignalModule = Signals
            ''' <summary>
            ''' These indicator names all file under Signals (12), not under Technicals (14).
            ''' </summary>
            Indicator = Signals
            ChartIndicator = Signals
            ChartSignal = Signals
            Prototype = Signals
            SystemIndicator = Signals
            Strategy_Results = Signals
            Research = Signals
            Use_In_Symbol_Selector = SymbolSelector
            ''' <summary>
            ''' The names from here to Loader all take Technicals (14), including Customer, Tool and
            ''' Condition.
            ''' </summary>
            Technical = Technicals
            Technical_Study = Technicals
            Technical_Transform_Series = Technicals
            Technical_Indicator = Technicals
            Customer = Technicals
            Tool = Technicals
            Condition = Technicals
            Loader = Technicals
            ''' <summary>
            ''' Every trigger name, Stop_Trigger included, maps to Triggers (15).
            ''' </summary>
            Trigger = Triggers
            Trigger_Class = Triggers
            Stop_Trigger = Triggers
            ''' <summary>
            ''' Order, notifier and workflow names all share Utility (16), as does System.
            ''' </summary>
            Strategies = Utility
            Strategy_Utility = Utility
            StrategyUtility = Utility
            UtilityStrategy = Utility
            WorkflowUtility = Utility
            ExecutionStep = Utility
            Flow_Switch = Utility
            Order = Utility
            Order_Management = Utility
            MassOrderOperation_Utility = Utility
            IDE_Class = Utility
            VirtualOrderGenerator = Utility
            Notifier = Utility
            Advanced_Junior = Utility
            System = Utility
            ChartPatternSource = ChartPatterns
        End Enum

        ''' <summary>Where a technical draws: its names that mean the same place share a value.</summary>
        Public Enum EnumChartType
            ''' <summary>
            ''' A new entry starts at NoCharts (0) because that is the enum's default value.
            ''' </summary>
            NoCharts = 0
            ''' <summary>
            ''' The names Line, Chart_LineOnly and Series below are the same value 1, so testing any
            ''' one of them also matches the others.
            ''' </summary>
            Line_Trend = 1
            Line = Line_Trend
            Chart_LineOnly = Line_Trend
            Series = Line_Trend
            ''' <summary>
            ''' Overlay (2) covers every "main price area" name, including
            ''' AddinDisplayOnPriceChartAllowed.
            ''' </summary>
            Overlay = 2
            Main_Panel = Overlay
            Main_Price_Area = Overlay
            Price_and_Technical = Overlay
            AddinDisplayOnPriceChartAllowed = Overlay
            ''' <summary>
            ''' Oscillator and OSC equal Own_Panel (3).
            ''' </summary>
            Own_Panel = 3
            Oscillator = Own_Panel
            OSC = Own_Panel
            Candlestick_Pattern = 4
            Pattern = Candlestick_Pattern
            ''' <summary>
            ''' The names from Marker (5) through SingleAsset (11) have no aliases.
            ''' </summary>
            Marker = 5
            OverBar = 6
            UnderBar = 7
            Generate_Signals = 8
            CartesianChart = 9
            ExternalCharts = 10
            SingleAsset = 11
        End Enum

        Public Property Title As String
        Public Property Description As String
        Public Property UniqueGUID As String
        ''' <summary>
        ''' AddinType starts at None (0) until it is set or loaded.
        ''' </summary>
        Public Property AddinType As EnumAddinType
        Public Property ChartType As EnumChartType
        Public Property ChartsMultipleSeries As Boolean
        Public Property Tag As String
        ''' <summary>The group (category) the Tools menu files a custom window add-in under.</summary>
        Public Property ToolbarGroupTitle As String
        Public Property Version As String
        Public Property Released As Date
        Public Property Updated As Date
        Public Property QuickInfoURL As String
        Public Property UpdateURLFolder As String
        Public Property SortPriority As Integer
        Public Property StrategyID As String
        ''' <summary>
        ''' Under the buckets above, each alias's value is the bucket the entry is filed in.
        ''' </summary>
        Public Property DataSourceRoute As AddInDataApplication.EnumDataSourceRoute

        ''' <summary>
        ''' Returns Title, so a list that shows entries through ToString shows their titles. An
        ''' entry with no title returns Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Title
        End Function

    End Class

End Namespace
