Namespace Addin

    ''' <summary>
    ''' The input of an add-in run by the host. It names the request hint (why the host asks) and the
    ''' property-extension context (what reads the output), and lists the output values it offers.
    ''' </summary>
    <Serializable()> Public Class InputBase : Inherits InputSuperBase
        Implements Interfaces.ISupportOptimizations

        Public Enum EnumRequestHint
            None = 0
            RealtimeSignal = 1
            consider_last_period = 2
        End Enum

        Public Enum EnumPropertyExtensionContext
            None = 0
            TradeManager = 1
            Output_Value = 2
            CommandPromptEditor = 3
        End Enum

        ''' <summary>The weight of this condition's result when a weighting data miner averages its children.</summary>
        <Attributes.StrategyWeightingProperty()> Public Property Addin_Weighting As Decimal = 1D

        ''' <summary>Which results of this condition a weighting data miner takes in.</summary>
        <Attributes.StrategyWeightingProperty()> Public Property Addin_Weighting_Behavior As Interfaces.EnumAddin_Weighting_Behavior

        ''' <summary>The back-test optimisation settings of this input's properties, by property name.</summary>
        Public Property Optimizations As New Dictionary(Of String, Abstracts.OptimizationSetting) Implements Interfaces.ISupportOptimizations.Optimizations

        Public Function OptimizationExist(PropertyName As String) As Boolean Implements Interfaces.ISupportOptimizations.OptimizationExist
            Return Optimizations IsNot Nothing AndAlso Optimizations.ContainsKey(PropertyName)
        End Function

        Public Function OptimizationsExist() As Boolean
            Return Optimizations IsNot Nothing AndAlso Optimizations.Count > 0
        End Function

        ''' <summary>Saved with its optimisation settings, so a condition's copy and its store keep them.</summary>
        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            If Optimizations IsNot Nothing Then x.Add(SaveItems("Optimizations", Optimizations.Values))
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Optimizations = New Dictionary(Of String, Abstracts.OptimizationSetting)
            If e.Element("Optimizations") Is Nothing Then Exit Sub
            For Each o In e.Element("Optimizations").Elements
                Dim s As New Abstracts.OptimizationSetting
                s.Load(o)
                Optimizations(s.PropertyName) = s
            Next
        End Sub

        ''' <summary>The named values this input's add-in offers to property extensions (none by default).</summary>
        Public Overridable Function GetPropertyExtensionOutputValueList() As List(Of PropertyExtensionOutputValueItem)
            Return New List(Of PropertyExtensionOutputValueItem)
        End Function

    End Class

End Namespace
