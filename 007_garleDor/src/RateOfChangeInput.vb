' Settings for the rate-of-change signal, together with the rules the data form uses to build its
' lists and to show or hide fields. Each target is chosen from a fixed list in which the value
' 2000 is the Custom entry. GetBullishTargetValue and GetBearTargetValue replace that entry with
' the matching custom field, and both IsValid and the signal calculation read targets only through
' them. Mode picks whether the current price comes from a candle or from a live quote, and the
' display rules show the price-type field that mode uses.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class RateOfChangeInput
    Inherits LocalSignalInputBase
    Implements Interfaces.ICreateCustomDataFormList
    Implements Interfaces.IGenerateDataFormDisplayRules
    Implements Interfaces.IHistoricalDataWindowSelection

    Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Dim retVal As New List(Of KeyValuePair(Of String, String))
        ' The property name is ignored, so both target lists are identical. Each holds 21 steps
        ' from -100 to 100 by 10, with each integer converted to text for both key and label,
        ' followed by 2000 labelled Custom.
        For i As Integer = -100 To 100 Step 10
            retVal.Add(New KeyValuePair(Of String, String)(i, i))
        Next
        retVal.Add(New KeyValuePair(Of String, String)((2000).ToString, "Custom"))
        Return retVal
    End Function

    <FormDisplayTrigger>
    Public Property Mode As EnumMode

    <FormSeparatorAttribute("Price Types")>
    <Display(Description:="Price Type for current candle.")>
    <FormDisplayTrigger>
    Public Property Current_Price_type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.High
    <Display(Description:="Price Type for current candle.")>
    Public Property Current_Quote_Price_type As Abstracts.CommonShared.EnumQuotePriceType = Abstracts.CommonShared.EnumQuotePriceType.Ask

    <Display(Description:="Price Type for previous candle defined by 'Look Back'.")>
    Public Property Previous_Price_type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Low

    <Display(Description:="Amount in which the rate is factored by. A setting of 100 will basically convert to percentage. Use a different number if you wish to exaggerate the underlying calculation ( ( C - P ) / P  ) * [Rate_Factor].")>
    Public Property Rate_Factor As Decimal = 100

    Public Property Selection_Window_Size As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Look_Back
        End Get
        Set(value As Integer)
            ' Negative sizes are clamped to 0. A size of 0 makes the signal compare two price
            ' types of the same bar, for example High against Low with the defaults.
            If value < 0 Then value = 0
            _Look_Back = value
        End Set
    End Property
    Private _Look_Back As Integer = 2
    Private _Selection_Offset As Integer

    <Display(Name:="Offset", Description:="Specifies starting position of candle selection. Zero denotes current candle, while 3 equals 3 candles in the past.")>
    Public Property Selection_Shift As Integer Implements Interfaces.IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Selection_Offset
        End Get
        Set(value As Integer)
            ' Clamped like the window size. With an offset of 3, the newest bar the signal treats
            ' as current is three bars before the last.
            If value < 0 Then
                value = 0
            End If
            _Selection_Offset = value
        End Set
    End Property

    <FormSeparatorAttribute("Bullish Conditions")>
    <Display(Description:="Specifies when bullishness is valid.")>
    Public Property Bullish_When As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Above
    <Display(Description:="Specifies the price point type used to calculate signal.")>
    <FormDisplayTrigger>
    <GeneratesCustomListOnDataForm>
    Public Property Bullish_Target As Decimal
    Public Property Bullish_Custom As Decimal = 80

    <FormSeparatorAttribute("Bearish Conditions")>
    <Display(Description:="Specifies when bearishness is valid.")>
    Public Property Bearish_When As DataHelper.EnumLevelAboveBelowType = DataHelper.EnumLevelAboveBelowType.Below
    <Display(Description:="Specifies the price point type used to calculate signal.")>
    <GeneratesCustomListOnDataForm>
    <FormDisplayTrigger>
    Public Property Bearish_Target As Decimal
    Public Property Bearish_Custom As Decimal = 20

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim retVal As New Rules.DataFormDisplayRule
        Dim Grp As New List(Of String)
        Dim Grpr As New List(Of String)
        Select Case PropertyName
            Case NameOf(Bearish_Target)
                ' The custom value field is shown only while the target is the Custom entry 2000,
                ' and it is hidden for any listed value.
                Grp.Add(NameOf(Bearish_Custom)) : If Me.Bearish_Target = 2000 Then retVal.ShowProperties.AddRange(Grp) Else retVal.HideProperties.AddRange(Grp)
            Case NameOf(Bullish_Target)
                Grp.Add(NameOf(Bullish_Custom)) : If Me.Bullish_Target = 2000 Then retVal.ShowProperties.AddRange(Grp) Else retVal.HideProperties.AddRange(Grp)
            Case NameOf(Mode)
                Grp.Add(NameOf(Current_Price_type))
                Grpr.Add(NameOf(Current_Quote_Price_type))
                ' Candle mode shows the candle price type and hides the quote price type, and
                ' quote mode does the reverse.
                Select Case Mode
                    Case EnumMode.Candle_Sticks
                        retVal.ShowProperties.AddRange(Grp)
                        retVal.HideProperties.AddRange(Grpr)
                    Case EnumMode.Use_Current_Quote
                        retVal.HideProperties.AddRange(Grp)
                        retVal.ShowProperties.AddRange(Grpr)
                End Select
        End Select
        Return retVal
    End Function

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The subtitle shows the raw targets, so a custom target appears as 2000 rather than
            ' as its custom value.
            Return (Symbol & String.Format(" s({0}) o({1}) b({2}) r({3})", Selection_Window_Size, Selection_Shift, Bullish_Target.ToString, Bearish_Target.ToString)).Trim
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared on every call so that messages from an earlier check do not linger.
        Errors.Clear()
        ' This rejects settings that can never tell the two sides apart, for example Above with a
        ' target of 10 on both sides. The defaults, Above and Below with targets of 0, pass.
        If Me.Bullish_When = Me.Bearish_When AndAlso Me.GetBullishTargetValue() = Me.GetBearTargetValue() Then
            Errors.Add("Bullish & bearish settings can't be the same.")
        End If
        Return MyBase.IsValid
    End Function

    Public Overloads Function GetBullishTargetValue() As Decimal
        ' Example: Bullish_Target 2000 with Bullish_Custom 80 returns 80, and Bullish_Target 30
        ' returns 30.
        If Me.Bullish_Target = 2000 Then
            Return Me.Bullish_Custom
        Else
            Return Me.Bullish_Target
        End If
    End Function

    Public Overloads Function GetBearTargetValue() As Decimal
        ' The bearish side uses the same substitution, and its custom default is 20.
        If Me.Bearish_Target = 2000 Then
            Return Me.Bearish_Custom
        Else
            Return Me.Bearish_Target
        End If
    End Function

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Enum EnumMode
        Candle_Sticks
        Use_Current_Quote
    End Enum
End Class
