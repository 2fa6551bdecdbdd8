Option Explicit On
Option Strict On


''' <summary>
''' Settings for quote-level analysis. GetDataFormDisplayRules decides which fields the form shows
''' for the current choices.
''' </summary>
<Serializable>
Public Class Level_1_AnalysisInput
    Inherits [Addin].QuoteSignalInput
    Implements Interfaces.IGenerateDataFormDisplayRules


    ''' <summary>
    ''' Defaults to a buy signal with a window of 20 to 300 samples.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Signals = Addin.SignalOutputItem.EnumSignalType.Buy
        ' Minimum_Samples and Maximum_Samples are properties over plain Integer fields with no
        ' initializers, so without these two assignments a new input would start with both at
        ' zero.
        Minimum_Samples = 20
        Maximum_Samples = 300
    End Sub

    ''' <summary>
    ''' Backing field for Signals. It holds the enum's zero value until the constructor stores Buy.
    ''' </summary>
    Private _Signals As Addin.SignalOutputItem.EnumSignalType
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the type of signal to emit when target asset's criteria matches the symbols' criteria. Example: Symbols: MSFT, FB , GOOG ; Target MSFT. This denotes if the MSFT's criteria is the {BEST, WORST, Etc} of the symbols then this signals a Buy or Sell.")>
    Public Property Signals() As Addin.SignalOutputItem.EnumSignalType
        Get
            Return _Signals
        End Get
        Set(ByVal value As Addin.SignalOutputItem.EnumSignalType)
            _Signals = value
        End Set
    End Property

    Private _Symbol As String
    ''' <summary>
    ''' The override keeps the symbol in this class's own field _Symbol, and the value is read back
    ''' through this property without going through the base implementation.
    ''' </summary>
    Public Overrides Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(ByVal value As String)
            _Symbol = value
        End Set
    End Property

    ''' <summary>
    ''' AnalysisType is read twice in GetDataFormDisplayRules. It sets the Curent_To_Previous_Type
    ''' toggle on every call, and it chooses the second-point fields when AnalysisType itself is the
    ''' changed property.
    ''' </summary>
    Private _AnalysisType As EnumLevel_1_AnalysisTypes
    ''' <summary>
    ''' The names of properties marked FormDisplayTrigger are matched as strings in
    ''' GetDataFormDisplayRules. Renaming one silently drops its display rule.
    ''' </summary>
    <Attributes.FormSeparator("Data")>
    <Attributes.FormDisplayTrigger()>
    <System.ComponentModel.DataAnnotations.Display(Name:="Analysis Type", Description:=" Specifies how the points are compared and analyzed")>
    Public Property AnalysisType() As EnumLevel_1_AnalysisTypes
        Get
            Return _AnalysisType
        End Get
        Set(ByVal value As EnumLevel_1_AnalysisTypes)
            _AnalysisType = value
        End Set
    End Property

    ''' <summary>
    ''' Shown only while AnalysisType is Curent_To_Previous, through the toggle that opens
    ''' GetDataFormDisplayRules.
    ''' </summary>
    Private _Curent_To_Previous_Type As EnumCurent_To_Previous
    Public Property Curent_To_Previous_Type() As EnumCurent_To_Previous
        Get
            Return _Curent_To_Previous_Type
        End Get
        Set(ByVal value As EnumCurent_To_Previous)
            _Curent_To_Previous_Type = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this to 20. The setter stores any value as given, with no range check
    ''' here.
    ''' </summary>
    Private _Minimum_Samples As Integer
    Public Property Minimum_Samples() As Integer
        Get
            Return _Minimum_Samples
        End Get
        Set(ByVal value As Integer)
            _Minimum_Samples = value
        End Set
    End Property

    Private _Maximum_Samples As Integer
    Public Property Maximum_Samples() As Integer
        Get
            Return _Maximum_Samples
        End Get
        Set(ByVal value As Integer)
            _Maximum_Samples = value
        End Set
    End Property

    ''' <summary>
    ''' When this changes, GetDataFormDisplayRules toggles Math_Average_Type_1 to match its new
    ''' value.
    ''' </summary>
    Private _Apply_Math_Average_1 As Boolean
    <Attributes.FormSeparator("Data Point #1")>
    <Attributes.FormDisplayTrigger()>
    Public Property Apply_Math_Average_1() As Boolean
        Get
            Return _Apply_Math_Average_1
        End Get
        Set(ByVal value As Boolean)
            _Apply_Math_Average_1 = value
        End Set
    End Property

    Private _Data_Point_1 As Abstracts.Level1Quote.EnumLevel_1_DataPointType
    Public Property Data_Point_1() As Abstracts.Level1Quote.EnumLevel_1_DataPointType
        Get
            Return _Data_Point_1
        End Get
        Set(ByVal value As Abstracts.Level1Quote.EnumLevel_1_DataPointType)
            _Data_Point_1 = value
        End Set
    End Property

    ''' <summary>
    ''' Its visibility is refreshed only when Apply_Math_Average_1 is the changed property. Editing
    ''' other fields leaves it as it was.
    ''' </summary>
    Private _Math_Average_Type_1 As Enums.EnumMathAverageType
    Public Property Math_Average_Type_1() As Enums.EnumMathAverageType
        Get
            Return _Math_Average_Type_1
        End Get
        Set(ByVal value As Enums.EnumMathAverageType)
            _Math_Average_Type_1 = value
        End Set
    End Property


    ''' <summary>
    ''' Read in two places: when it changes, and when AnalysisType turns to the ratio, where it
    ''' decides whether Math_Average_Type_2 is shown.
    ''' </summary>
    Private _Apply_Math_Average_2 As Boolean
    <Attributes.FormSeparator("Data Point #2")>
    <Attributes.FormDisplayTrigger()>
    Public Property Apply_Math_Average_2() As Boolean
        Get
            Return _Apply_Math_Average_2
        End Get
        Set(ByVal value As Boolean)
            _Apply_Math_Average_2 = value
        End Set
    End Property

    Private _Data_Point_2 As Abstracts.Level1Quote.EnumLevel_1_DataPointType
    Public Property Data_Point_2() As Abstracts.Level1Quote.EnumLevel_1_DataPointType
        Get
            Return _Data_Point_2
        End Get
        Set(ByVal value As Abstracts.Level1Quote.EnumLevel_1_DataPointType)
            _Data_Point_2 = value
        End Set
    End Property

    Private _Math_Average_Type_2 As Enums.EnumMathAverageType
    Public Property Math_Average_Type_2() As Enums.EnumMathAverageType
        Get
            Return _Math_Average_Type_2
        End Get
        Set(ByVal value As Enums.EnumMathAverageType)
            _Math_Average_Type_2 = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the operator shows or hides Value_2, depending on whether
    ''' CommonShared.RequiresSecondValue reports that the operator needs a second bound.
    ''' </summary>
    Private _Operator As Abstracts.CommonShared.EnumOperatorTypes
    <Attributes.FormDisplayTrigger()>
    <Attributes.FormSeparator("Price Movement Amount")>
    Public Property [Operator]() As Abstracts.CommonShared.EnumOperatorTypes
        Get
            Return _Operator
        End Get
        Set(ByVal value As Abstracts.CommonShared.EnumOperatorTypes)
            _Operator = value
        End Set
    End Property

    ''' <summary>
    ''' No rule in GetDataFormDisplayRules names Value_1, so nothing in this class hides it.
    ''' </summary>
    Private _Value_1 As Decimal
    Public Property Value_1() As Decimal
        Get
            Return _Value_1
        End Get
        Set(value As Decimal)
            _Value_1 = value
        End Set
    End Property

    ''' <summary>
    ''' Value_2's visibility is worked out again only when Operator is the changed property.
    ''' </summary>
    Private _Value_2 As Decimal
    Public Property Value_2() As Decimal
        Get
            Return _Value_2
        End Get
        Set(value As Decimal)
            _Value_2 = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

    ''' <summary>
    ''' Builds one rule object per call from the name of the changed property. For example, with
    ''' PropertyName "AnalysisType" and the ratio type, Data_Point_2 and Apply_Math_Average_2 are
    ''' shown, Math_Average_Type_2 follows Apply_Math_Average_2, and the two are then toggled on
    ''' again. With Single_Data_Point all three are hidden and then toggled off.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        ' The function name serves as the result variable. Names that no Case lists still get a
        ' rule back, holding only the Curent_To_Previous_Type toggle.
        GetDataFormDisplayRules = New Rules.DataFormDisplayRule()
        Dim GetCurrentRules As New List(Of String) From {}
        ' A new list on each call, so each branch starts with only the names it adds itself.
        Dim AddToogle As New List(Of String) From {}
        ' This toggle runs for every property name, so Curent_To_Previous_Type follows
        ' AnalysisType whichever field changed.
        GetDataFormDisplayRules.AddToogleType("Curent_To_Previous_Type", Me.AnalysisType = EnumLevel_1_AnalysisTypes.Curent_To_Previous)
        Select Case PropertyName
            Case "Operator"
                AddToogle.Add("Value_2")
                ' Value_2 is toggled by whether the chosen operator needs a second value.
                GetDataFormDisplayRules.AddToogleType(AddToogle, Abstracts.CommonShared.RequiresSecondValue(Me.Operator))
            Case "AnalysisType"
                ' These two names are collected first, because both inner branches and the toggle
                ' after them use the same list.
                AddToogle.Add("Data_Point_2")
                AddToogle.Add("Apply_Math_Average_2")
                ' Data_Point_1 hides all second-point fields. The ratio shows them, and its
                ' average type then follows Apply_Math_Average_2.
                Select Case Me.AnalysisType
                    Case EnumLevel_1_AnalysisTypes.Single_Data_Point
                        ' Only the Single_Data_Point branch adds Math_Average_Type_2 to the shared
                        ' list. The final toggle therefore covers it only in that case.
                        AddToogle.Add("Math_Average_Type_2")
                        GetDataFormDisplayRules.HideProperties.AddRange(AddToogle)
                        GetDataFormDisplayRules.HideProperties.Add("Math_Average_Type_2")
                    Case EnumLevel_1_AnalysisTypes.Data_Point_1_Divided_By_Data_Point_2
                        GetDataFormDisplayRules.ShowProperties.AddRange(AddToogle)
                        GetDataFormDisplayRules.AddToogleType("Math_Average_Type_2", Me.Apply_Math_Average_2)
                End Select
                ' This toggle applies after the inner Select. Types that Select does not list
                ' still have their second-point fields toggled, by whether the type is the ratio.
                GetDataFormDisplayRules.AddToogleType(AddToogle, Me.AnalysisType = EnumLevel_1_AnalysisTypes.Data_Point_1_Divided_By_Data_Point_2)
            Case "Apply_Math_Average_1"
                ' The list holds just this one name, so only the first point's average type is
                ' toggled.
                AddToogle.Add("Math_Average_Type_1")
                GetDataFormDisplayRules.AddToogleType(AddToogle, Me.Apply_Math_Average_1)
            Case "Apply_Math_Average_2"
                AddToogle.Add("Math_Average_Type_2")
                GetDataFormDisplayRules.AddToogleType(AddToogle, Me.Apply_Math_Average_2)
        End Select
    End Function


End Class


''' <summary>
''' Per-strategy state for continuous quote analysis. Results is a ConcurrentDictionary, so its
''' entries can be read and replaced from several threads without outside locking.
''' </summary>
<Serializable>
Public NotInheritable Class Level_1_AnalysisAddinState
    Inherits Arguments.ContinuousAnalysisState
    ''' <summary>
    ''' Latest result per StrategyID. A key holding Nothing means the last pass produced no value.
    ''' </summary>
    Public Results As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Decimal?)
    ''' <summary>
    ''' Local time, set at construction and refreshed by TimeStamp.
    ''' </summary>
    Public LastModified As Date = Now

    ''' <summary>
    ''' Friend, so only code in this assembly can refresh LastModified. Like the initializer, it
    ''' uses Now, which is local time.
    ''' </summary>
    Friend Sub TimeStamp()
        LastModified = Now
    End Sub
End Class
