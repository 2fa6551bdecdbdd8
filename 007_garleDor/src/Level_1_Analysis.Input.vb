' Settings for a level-1 quote analysis signal. With the single data point solution, one data
' point is tested against Value_1 and, if needed, Value_2 through Operator. With the other
' solution, Data_Point_1 is divided by Data_Point_2. Each data point can be smoothed by its own
' math average. GetDataFormDisplayRules tells the data form which of these fields apply.
Imports garleDor.Addin
Imports garleDor.Interfaces

Public NotInheritable Class Level_1_AnalysisInput
    Inherits QuoteSignalInput
    Implements IGenerateDataFormDisplayRules


    Public Property AnalysisType As EnumLevel_1_AnalysisTypes
    Public Property Curent_To_Previous_Type As EnumCurent_To_Previous
    Public Property Data_Point_1 As Abstracts.Level1Quote.EnumLevel_1_DataPointType
    Public Property Minimum_Samples As Integer = 2
    Public Property Maximum_Samples As Integer = 10
    Public Property Apply_Math_Average_1 As Boolean = False
    Public Property Math_Average_Type_1 As Utils.MathNetMAType = Utils.MathNetMAType.Simple


    Public Enum EnumSolution
        Single_DataPoint_Analysis = 0
        Data_Point_1_Divided_By_Data_Point_2 = 1
    End Enum
    Public Property Solution As EnumSolution
    Public Property Data_Point_2 As Abstracts.Level1Quote.EnumLevel_1_DataPointType
    Public Property Apply_Math_Average_2 As Boolean = False
    Public Property Math_Average_Type_2 As Utils.MathNetMAType = Utils.MathNetMAType.Simple

    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.LONG_SHORT

    Public Overloads Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes
    Public Overloads Property Value_1 As Double
    Public Overloads Property Value_2 As Double

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim gdf As New Rules.DataFormDisplayRule
        ' Operator, Value_1 and Value_2 are toggled on only for single data point analysis, since
        ' the ratio solution does not read them.
        gdf.AddToogleType("Operator", Solution = EnumSolution.Single_DataPoint_Analysis)
        gdf.AddToogleType("Value_1", Solution = EnumSolution.Single_DataPoint_Analysis)
        gdf.AddToogleType("Value_2", Solution = EnumSolution.Single_DataPoint_Analysis)


        Dim hideprop As New List(Of String)
        Dim showprop As New List(Of String)
        ' Only a change to Operator or Solution re-evaluates Value_2; for any other property name
        ' the rule carries just the toggles above.
        Select Case PropertyName
            Case "Operator", "Solution"
                If Solution = EnumSolution.Single_DataPoint_Analysis Then
                    showprop.Add("Value_2")
                    ' For example, under single data point analysis Value_2 is shown when
                    ' RequiresSecondValue reports that the chosen operator needs a second value,
                    ' and hidden otherwise.
                    If Abstracts.CommonShared.RequiresSecondValue([Operator]) = True Then
                        gdf.ShowProperties.AddRange(showprop)
                    Else
                        gdf.HideProperties.AddRange(showprop)
                    End If
                Else
                    hideprop.Add("Value_2")
                    gdf.HideProperties.AddRange(hideprop)
                End If
        End Select
        Return gdf
    End Function

End Class

