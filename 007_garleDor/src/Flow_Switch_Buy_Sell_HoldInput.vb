' Holds the form settings for a flow switch that shares a buy/sell/hold signal through a keyed
' entry. The Writing modes publish Output_Value, and Reading mode compares the shared value
' against Operator, Value_1 and Value_2. Mode and Operator are marked as form display triggers,
' and GetDataFormDisplayRules answers for each of them with the fields to hide, show or toggle.
' GetSessionKeyName turns Key into the name under which the value is shared. Validate and
' IgnoreProcessingChildStrategies only act when Mode is Writing_Signals_From_Child_Strategy.
Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class Flow_Switch_Buy_Sell_HoldInput
    Inherits garleDor.Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    Enum EnumMode
        Reading
        Writing
        Writing_Signals_From_Child_Strategy
    End Enum

    ''' <summary>
    ''' The numeric values, not the declaration order, rank the targets: Strong_Sell 0, Weak_Sell 5,
    ''' Sell 10, Hold 20, Weak_Buy 25, Buy 30, Strong_Buy 40. So Weak_Sell sits below Sell in any
    ''' numeric comparison.
    ''' </summary>
    Enum EnumBSHTargetType
        Strong_Sell = 0
        Sell = 10
        Weak_Sell = 5
        Hold = 20
        Weak_Buy = 25
        Buy = 30
        Strong_Buy = 40
    End Enum


    Enum EnumLevel
        Shared_At_Order_Level = 1
        Shared_At_Order_Root_Level = 2
    End Enum

    <Attributes.FormDisplayTrigger>
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the reading or writing mode.")>
    Public Property Mode As EnumMode
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the level at which information is shared.")>
    Public Property Level As EnumLevel = EnumLevel.Shared_At_Order_Level

    Private _Key As String = "My Key"
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the 'Name' in which information is shared. Only alphanumeric 'Key' names are valid. No special characters")>
    Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            ' In Visual Basic a string compared with = to Nothing also matches an empty string, so
            ' both Nothing and "" fall back to the default key.
            If value = Nothing Then value = "My Key"
            _Key = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only in Writing_Signals_From_Child_Strategy mode; Reading and Writing return
    ''' False.
    ''' </summary>
    Public Overrides Function IgnoreProcessingChildStrategies() As Boolean
        Return Me.Mode = EnumMode.Writing_Signals_From_Child_Strategy
    End Function

    <ComponentModel.DataAnnotations.Display(Description:="Specifies the 'Writing' mode value in which the 'Reading' mode will compare against.")>
    Public Property Output_Value As EnumBSHTargetType = EnumBSHTargetType.Hold

    <Attributes.FormDisplayTrigger>
    Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes = Abstracts.CommonShared.EnumOperatorTypes.Equal
    Public Property Value_1 As EnumBSHTargetType = EnumBSHTargetType.Hold
    Public Property Value_2 As EnumBSHTargetType = EnumBSHTargetType.Hold


    Public Overrides Function GetIconName(a As Addin.AddinClassInfo) As String
        Select Case Me.Mode
            Case EnumMode.Reading
                Return "Addin_Flow_Switch_Reading_BSH.png"
            Case EnumMode.Writing, EnumMode.Writing_Signals_From_Child_Strategy
                Return "Addin_Flow_Switch_Writing_BSH.png"
            Case Else
                Return ""
        End Select
    End Function

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Symbol As String

    Public Overrides Function Validate(s As Abstracts.MarketCondition) As Abstracts.Errors
        Dim err As New Abstracts.Errors
        ' The child-strategy check applies only to Writing_Signals_From_Child_Strategy; the other
        ' modes get back an empty error list.
        If Not Me.Mode = EnumMode.Writing_Signals_From_Child_Strategy Then Return err
        ' OrElse short-circuits, so First is read only when exactly one item exists; zero items or
        ' two items fail before it is reached.
        If s.Items.Count <> 1 OrElse Not s.Items.First.IsEnabled Then  'Only one enabled strategy can be processed for displaying to form for Output configuration
            err.Add("Please add one enabled child strategy that supports signal output i.e. Signal, or Quote Signal .")
        End If
        Return err
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rule As New Rules.DataFormDisplayRule
        Dim HideList As New List(Of String)
        Dim ShowList As New List(Of String)
        Select Case PropertyName
            Case "Mode"
                ' Both writing modes hide the comparison fields. Output_Value is toggled with True
                ' for Writing and False for Writing_Signals_From_Child_Strategy. Reading delegates
                ' to the Operator rule, so both triggers give the same layout.
                Select Case Me.Mode
                    Case EnumMode.Writing, EnumMode.Writing_Signals_From_Child_Strategy
                        HideList.AddRange({"Operator", "Value_1", "Value_2"})
                        rule.HideProperties.AddRange(HideList)
                        rule.AddToogleType("Output_Value", Me.Mode = EnumMode.Writing)
                    Case Else
                        rule = Me.GetDataFormDisplayRules("Operator")
                End Select
            Case "Operator"
                Select Case Me.Mode
                    Case EnumMode.Reading
                        HideList.AddRange({"Operator", "Value_1"})
                        rule.ShowProperties.AddRange(HideList)
                        ' Value_2 is toggled by whether the chosen operator needs a second value,
                        ' so changing Operator reshapes the form in Reading mode.
                        rule.AddToogleType("Value_2", Abstracts.CommonShared.RequiresSecondValue(Me.[Operator]))

                End Select
                ' This runs for every mode, so in Reading the flag passed for Output_Value is
                ' False.
                rule.AddToogleType("Output_Value", Me.Mode = EnumMode.Writing)
        End Select
        Return rule
    End Function

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

#Region "GUI specific"
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property
#End Region


    Public Overrides Function IsSafeRequest() As Boolean
        'Return False to display an overlay mask in order to warn about critical changes i.e. changing an ESL script
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

    Public Function GetSessionKeyName() As String
        ' Spaces become underscores, so the default "My Key" yields "My_Key".
        Return Me.Key.Replace(" ", "_")
    End Function

End Class
