' Exposes the Critical Points and Vector Solutions signal, which does no calculation of its own.
' GetData asks the input for the solution object matching its selected Solution and hands that
' object the same input.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
<Serializable()> _
Public NotInheritable Class CriticalPointsAndVectorSolutions
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {.Title = "[i] Critical Points and Vector Solutions",
                                          .Description = "Signals buy or sell based on various critical points and vector solutions.",
                                          .UniqueGUID = "520E53FE-B829-41B2-A31E-85D90929D741",
                                          .AddinType = AddinClassInfo.EnumAddinType.Strategy_Signal,
                                          .Released = New Date(2015, 10, 3),
                                          .QuickInfoURL = "http://help.tradingdesk.example/datawarehouse/help/manual/05_working_with_the_desk/_strategies/strategy_reference/signals/20_CriticalPointsAndVectorSolutions.htm"}
        End Get
    End Property

    Public Function GetData(e As CriticalPointsAndVectorSolutionsInput) As SignalOutput
        ' The whole outer input is passed on, not the solution object alone.
        Return e.GetSolution.GetData(e)
    End Function
End Class
