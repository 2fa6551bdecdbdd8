' Holds the settings of a limit order book analysis signal and the state it keeps. Each of two
' data points chooses a book side, one or all levels on that side, and one or all captured book
' snapshots, with statistics applied where all are chosen. Analysis_Type sets how the points
' combine, and the operator with one or two values sets a comparison. GetDataFormDisplayRules
' shows and hides dependent form fields for each trigger property, and the Get accessors return
' either point's settings through one enum argument. Level_2_AnalysisAddinState keeps results
' keyed by string with a last-changed time.
Option Explicit On
Option Strict On
Option Infer On

Imports garleDor.Abstracts
Imports garleDor.Addin
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Data
Imports System.Collections.Generic
Imports garleDor.Enums
Imports garleDor.Arguments
Imports garleDor.Rules
Imports System.Collections.Concurrent
Imports garleDor.Attributes
Imports garleDor.Interfaces

<Serializable()>
Public NotInheritable Class Level_2_AnalysisInput
    Inherits garleDor.Addin.QuoteSignalInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Every type except Single_Data_Point combines both points, and only Single_Data_Point hides
    ''' the data point 2 form fields.
    ''' </summary>
    Public Enum EnumLevel_2_AnalysisTypes
        Single_Data_Point

        Data_Point_1_Divided_By_Data_Point_2

        Data_Point_1_Minus_Data_Point_2

        Data_Point_1_Minus_Data_Point_2_Absolute

        Data_Point_1_Plus_Data_Point_2

    End Enum

    ''' <summary>
    ''' This enum and EnumDataPointIndexType both pick point 1 or 2; GetBook takes this one, and the
    ''' per-point accessors take the other.
    ''' </summary>
    Public Enum EnumPointType

        Data_Point_1

        Data_Point_2

    End Enum

    Public Enum EnumDataPointIndexType
        Datapoint_1
        Datapoint_2
    End Enum

    ''' <summary>
    ''' Single picks one item through the matching index property, and All applies the matching
    ''' statistics property across the items; the display rules show only the property that fits.
    ''' </summary>
    Public Enum EnumArrayType
        [Single]
        All
    End Enum

    ''' <summary>
    ''' Defaults to Buy until the user picks another signal.
    ''' </summary>
    Dim _Signals As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Buy

    ''' <summary>
    ''' Declared Overloads, so it hides the inherited Signals and uses its own backing field.
    ''' </summary>
    <Display(Description:="Specifies the type of signal to emit when target asset's criteria matches the source criteria.")> Public Overloads Property Signals As SignalOutputItem.EnumSignalType
        Get
            Return _Signals
        End Get
        Set(value As SignalOutputItem.EnumSignalType)
            _Signals = value
        End Set
    End Property

    Dim _Symbol As String

    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

    Dim _Analysis_Type As EnumLevel_2_AnalysisTypes

    ''' <summary>
    ''' Marked as a display trigger; GetDataFormDisplayRules has a case for it and for each other
    ''' trigger property, and here it decides whether the data point 2 fields appear.
    ''' </summary>
    <FormDisplayTrigger> <FormSeparator("Data")> Public Property Analysis_Type As EnumLevel_2_AnalysisTypes
        Get
            Return _Analysis_Type
        End Get
        Set(value As EnumLevel_2_AnalysisTypes)
            _Analysis_Type = value
        End Set
    End Property

    <HideFormMember> Public Property Curent_To_Previous_Type As EnumCurent_To_Previous

    ''' <summary>
    ''' Defaults: five book levels, between 10 and 300 samples, and one snapshot every 100
    ''' milliseconds.
    ''' </summary>
    Public Property Book_Depth As Integer = 5

    <Display(Description:="Amount of historical snapshots to keep.")> Public Property Minimum_Samples As Integer = 10

    Public Property Maximum_Samples As Integer = 300

    <Display(Description:="Amount of time each limit book snapshot is captured in milliseconds.")> Public Property Frequency As Integer = 100

#Region "Book Data Point #1"

    <Display(Name:="Side")> <FormSeparator("Data Point #1")> Public Property Side_Type_1 As Abstracts.LOBSide.EnumLOBSideType = Abstracts.LOBSide.EnumLOBSideType.Ask

    <Display(Name:="Side Level Type")> <FormDisplayTrigger> Public Property Side_Level_Type_1 As EnumArrayType

    ''' <summary>
    ''' Defaults to 1, the second level, and is shown on the form only while Side_Level_Type_1 is
    ''' Single.
    ''' </summary>
    <Display(Name:="Side Level Index", Description:="Specifies a limit order book level. Zero is the top level, 1 equals the 2nd level.")> Public Property Side_Level_Index_1 As Integer = 1

    <Display(Name:="Side Statistics", Description:="Specifies the type of math to apply to the selected side levels.")> Public Property Side_Statistics_1 As EnumMathAverageType

    ''' <summary>
    ''' Defaults to All, so the form first shows Books_Statistics_1 and hides
    ''' Books_Selection_Index_1.
    ''' </summary>
    <FormDisplayTrigger> <Display(Name:="Books Selection Type")> Public Property Books_Selection_Type_1 As EnumArrayType = EnumArrayType.All

    <Display(Name:="Books Selection Index", Description:="Specifies a limit order book. Zero is the latest book snapshot, 1 equals the 2nd latest book snapshot.")> Public Property Books_Selection_Index_1 As Integer = 0

    <Display(Name:="Books Statistics", Description:="Specifies the type of math to apply to the selected books.")> Public Property Books_Statistics_1 As EnumMathAverageType

#End Region

#Region "Book Data Point #2"

    ''' <summary>
    ''' Defaults to None, unlike point 1, which defaults to Ask.
    ''' </summary>
    <Display(Name:="Side")> <FormSeparator("Data Point #2")> Public Property Side_Type_2 As Abstracts.LOBSide.EnumLOBSideType = Abstracts.LOBSide.EnumLOBSideType.None

    <Display(Name:="Side Level Type")> <FormDisplayTrigger> Public Property Side_Level_Type_2 As EnumArrayType

    <Display(Name:="Side Level Index", Description:="Specifies a limit order book level. Zero is the top level, 1 equals the 2nd level.")> Public Property Side_Level_Index_2 As Integer = 1

    <Display(Name:="Side Statistics", Description:="Specifies the type of math to apply to the selected side levels.")> Public Property Side_Statistics_2 As EnumMathAverageType

    <FormDisplayTrigger> <Display(Name:="Books Selection Type")> Public Property Books_Selection_Type_2 As EnumArrayType = EnumArrayType.All

    <Display(Name:="Books Selection Index", Description:="Specifies a limit order book. Zero is the latest book snapshot, 1 equals the 2nd latest book snapshot.")> Public Property Books_Selection_Index_2 As Integer = 0

    <Display(Name:="Books Statistics", Description:="Specifies the type of math to apply to the selected books.")> Public Property Books_Statistics_2 As EnumMathAverageType

#End Region

    ''' <summary>
    ''' Value_2 appears only when CommonShared.RequiresSecondValue is true for the chosen operator.
    ''' </summary>
    <FormSeparator("Price Movement Amount")> <FormDisplayTrigger> Public Property [Operator] As CommonShared.EnumOperatorTypes

    Public Property Value_1 As Decimal

    Public Property Value_2 As Decimal

    ''' <summary>
    ''' Built from the current settings by GetAutoInputTitle, so it follows every change to the
    ''' inputs.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

#Disable Warning BC40018
    ''' <summary>
    ''' Returns the visibility rule for one changed property: each AddToogleType call pairs one or
    ''' more field names with a flag that shows them when true and hides them when false. A property
    ''' name with no case yields an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim RuleStor As New DataFormDisplayRule
        Dim TrueList As New List(Of String)
        Dim FalseList As New List(Of String)
        Select Case PropertyName
            Case NameOf(Me.Operator)
                FalseList.Add(NameOf(Me.Value_2))
                RuleStor.AddToogleType(FalseList, CommonShared.RequiresSecondValue(Me.Operator))
            ' Point 2's side, level type and book type show only for two-point analyses. The four
            ' point 2 pair rules are rebuilt here as well, because they also depend on the
            ' analysis type.
            Case NameOf(Me.Analysis_Type)
                FalseList.Add(NameOf(Me.Side_Type_2))
                FalseList.Add(NameOf(Me.Side_Level_Type_2))
                FalseList.Add(NameOf(Me.Books_Selection_Type_2))
                RuleStor.AddToogleType(FalseList, Me.Analysis_Type <> EnumLevel_2_AnalysisTypes.Single_Data_Point)
                AddPoint2PairRules(RuleStor)
            ' Example: Single shows Side_Level_Index_1 and hides Side_Statistics_1, and All does
            ' the reverse; the book pair below follows the same pattern.
            Case NameOf(Me.Side_Level_Type_1)
                RuleStor.AddToogleType(NameOf(Me.Side_Statistics_1), Me.Side_Level_Type_1 = EnumArrayType.All)
                RuleStor.AddToogleType(NameOf(Me.Side_Level_Index_1), Me.Side_Level_Type_1 = EnumArrayType.Single)
            Case NameOf(Me.Books_Selection_Type_1)
                RuleStor.AddToogleType(NameOf(Me.Books_Statistics_1), Me.Books_Selection_Type_1 = EnumArrayType.All)
                RuleStor.AddToogleType(NameOf(Me.Books_Selection_Index_1), Me.Books_Selection_Type_1 = EnumArrayType.Single)

            ' A change to either point 2 type rebuilds all four point 2 fields; the unchanged pair
            ' simply gets the same result again.
            Case NameOf(Me.Side_Level_Type_2), NameOf(Me.Books_Selection_Type_2)
                AddPoint2PairRules(RuleStor)
        End Select
        Return RuleStor
    End Function
#Enable Warning BC40018

    ''' <summary>
    ''' Point 2 mirrors the point 1 rules: of each statistics and index pair only the one its type
    ''' selects is shown, and neither is shown for a single data point.
    ''' </summary>
    Private Sub AddPoint2PairRules(RuleStor As DataFormDisplayRule)
        Dim TwoPoints As Boolean = Me.Analysis_Type <> EnumLevel_2_AnalysisTypes.Single_Data_Point
        RuleStor.AddToogleType(NameOf(Me.Side_Statistics_2), TwoPoints AndAlso Me.Side_Level_Type_2 = EnumArrayType.All)
        RuleStor.AddToogleType(NameOf(Me.Side_Level_Index_2), TwoPoints AndAlso Me.Side_Level_Type_2 = EnumArrayType.Single)
        RuleStor.AddToogleType(NameOf(Me.Books_Statistics_2), TwoPoints AndAlso Me.Books_Selection_Type_2 = EnumArrayType.All)
        RuleStor.AddToogleType(NameOf(Me.Books_Selection_Index_2), TwoPoints AndAlso Me.Books_Selection_Type_2 = EnumArrayType.Single)
    End Sub

    Friend Function GetBook(level1StreamingSnapShot As List(Of LimitOrderBook), t As EnumPointType) As LOBSide.EnumLOBSideType

        Select Case t
            Case EnumPointType.Data_Point_1

                Select Case Books_Selection_Type_1

                    Case EnumArrayType.Single

                    Case EnumArrayType.All


                End Select

            Case EnumPointType.Data_Point_2

                Select Case Books_Selection_Type_2

                End Select


        End Select

    End Function

    ''' <summary>
    ''' Each accessor returns the point 1 setting for Datapoint_1 and the point 2 setting for any
    ''' other value, so callers can handle both points with one code path.
    ''' </summary>
    Friend Function GetBooks_Selection_Type(p As EnumDataPointIndexType) As EnumArrayType
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Books_Selection_Type_1
            Case Else
                Return Books_Selection_Type_2
        End Select
    End Function

    Friend Function GetSide_Statistics(p As EnumDataPointIndexType) As EnumMathAverageType
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Side_Statistics_1
            Case Else
                Return Side_Statistics_2
        End Select
    End Function

    Friend Function GetSide_Level_Index(p As EnumDataPointIndexType) As Integer
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Side_Level_Index_1
            Case Else
                Return Side_Level_Index_2
        End Select
    End Function

    Friend Function GetSide_Level_Type(p As EnumDataPointIndexType) As EnumArrayType
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Side_Level_Type_1
            Case Else
                Return Side_Level_Type_2
        End Select
    End Function

    Friend Function GetBooks_Statistics(p As EnumDataPointIndexType) As EnumMathAverageType
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Books_Statistics_1
            Case Else
                Return Books_Statistics_2
        End Select
    End Function

    Friend Function GetBooks_Selection_Index(p As EnumDataPointIndexType) As Integer
        Select Case p
            Case EnumDataPointIndexType.Datapoint_1
                Return Books_Selection_Index_1
            Case Else
                Return Books_Selection_Index_2
        End Select
    End Function

End Class

''' <summary>
''' Carries analysis results and the time they last changed; it is marked serializable like the
''' input class.
''' </summary>
<Serializable()>
Public NotInheritable Class Level_2_AnalysisAddinState
    Inherits garleDor.Arguments.ContinuousAnalysisState

    ''' <summary>
    ''' The concurrent dictionary lets several threads add and read entries without extra locking,
    ''' and the nullable values let an entry hold no number.
    ''' </summary>
    Public Results As New ConcurrentDictionary(Of String, Decimal?)

    ''' <summary>
    ''' Set to local time when the object is created and refreshed by TimeStamp.
    ''' </summary>
    Public LastModified As DateTime = Now

    ''' <summary>
    ''' Sets LastModified to the current local time; changing Results does not call this by itself.
    ''' </summary>
    Friend Sub TimeStamp()
        Me.LastModified = Now
    End Sub

End Class
