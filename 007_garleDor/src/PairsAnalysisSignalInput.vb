Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Media
''' <summary>
''' Holds the editable settings for a pairs-analysis signal: which signal type to raise, and whether
''' the current value is compared with a fixed number or with a population value built over a
''' shifted window of bars. The constructor sets defaults: a BUY signal, Greater_Than against 0.0,
''' and a one-bar shift. Compare_Type is left at its enum default, Current_Value_To_Population.
''' GetDataFormDisplayRules reads the current Compare_Type to choose which of the two field groups
''' is shown. Styling and inherited timing properties carry HideFormMember.
''' </summary>
Public NotInheritable Class PairsAnalysisSignalInput
    Inherits PairsAnalysisInput
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection


    Public Sub New()

        ' Pens of width 2 for the two period series.
        Period_Color_1 = New Pen(New SolidColorBrush(Colors.DarkKhaki), 2)
        Period_Color_2 = New Pen(New SolidColorBrush(Colors.Chocolate), 2)

        Signals = Addin.SignalOutputItem.EnumSignalType.BUY
        [Operator] = Abstracts.CommonShared.EnumOperatorTypes_One_Operator.Greater_Than

        ' The default shift of 1 leaves the current bar out of the population, as the
        ' Selection_Shift description suggests.
        Selection_Shift = 1
        ' Value_1 only matters under Current_Value_To_Fixed_Value, which is not the default, so
        ' this 0.0 stays hidden until the user switches modes.
        Value_1 = 0.0
    End Sub

    <Attributes.HideFormMember>
    Public Overrides Property Offset_Type As EnumOffsetType

    <Attributes.HideFormMember>
    Public Property Flag_Color As Color

    <Attributes.HideFormMember>
    Public Property Period_Color_1 As Pen

    <Attributes.HideFormMember>
    Public Property Period_Color_2 As Pen

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    <Display(Order:=-2000)>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType

    ''' <summary>
    ''' This is the only property name that GetDataFormDisplayRules answers with non-empty rules.
    ''' </summary>
    <Attributes.FormSeparator("Target Value Criteria")>
    <Attributes.FormDisplayTrigger>
    Public Property Compare_Type As EnumCompareType

    <Display(Description:="The operator used to compare the current value against a fixed or calculated population value.")>
    Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes_One_Operator

    Public Property Population_Calculation As Enums.EnumMathAverageType

    <Display(Description:="Specifies the amount of bars from the current bar to use in the calculation. Suggested value is 1 or greater to exclude the current value.")>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift

    <Display(Description:="Specifies the size of the amount of bars used in the calculation.")>
    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size

    <Display(Name:="Fixed Value")>
    Public Property Value_1 As Double


    ''' <summary>
    ''' The first member has the underlying value 0, so new instances start in population mode.
    ''' </summary>
    Public Enum EnumCompareType
        Current_Value_To_Population
        Current_Value_To_Fixed_Value
    End Enum

    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    ''' <summary>
    ''' Only "Compare_Type" produces show/hide rules. "Operator" and every other name return an
    ''' empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        ' The rule starts empty and is returned unchanged for any name but Compare_Type.
        Dim X As New Rules.DataFormDisplayRule

        Dim HideProps As New List(Of String)
        Dim ShowProps As New List(Of String)

        Select Case PropertyName
            Case "Operator"

            Case "Compare_Type"
                ShowProps.AddRange({"Value_1"})
                HideProps.AddRange({"Population_Calculation", "Selection_Shift", "Selection_Window_Size"})

                ' Fixed Value shows Value_1 and hides the population fields.
                If Me.Compare_Type = EnumCompareType.Current_Value_To_Fixed_Value Then

                    X.ShowProperties.AddRange(ShowProps)
                    X.HideProperties.AddRange(HideProps)
                Else

                    ' Any other compare type swaps the same two lists, so exactly one group is
                    ' visible at a time.
                    X.ShowProperties.AddRange(HideProps)
                    X.HideProperties.AddRange(ShowProps)
                End If

        End Select
        Return X
    End Function

End Class
