''' <summary>
''' Settings for a Renko-based signal. RenkoBaseInput holds the price choice and calculation style.
''' It also holds brick sizing, either a fixed size or an Average True Range value scaled by a
''' factor with minimum and maximum settings. It builds form display rules that show only the fields
''' the chosen sizing method uses. RenkoInput adds a look-back and buy and sell patterns, turning
''' enum names or custom comma lists into strings of 1, 0 and -1 through ConvertPatternFromString,
''' and its display rules extend the base result.
''' </summary>
<Serializable>
Public Class RenkoBaseInput
    Inherits LocalSignalInputBase
    Implements garleDor.Interfaces.IGenerateDataFormDisplayRules
    ''' <summary>
    ''' Matching uses the member name, not the number: ConvertPattern turns UP_Flat_Down into
    ''' "1,0,-1" and Down_Down into "-1,-1", so renaming a member changes its pattern. GetBuyPattern
    ''' and GetSellPattern handle None and Custom_Pattern themselves.
    ''' </summary>
    Public Enum EnumRenkoPatterns
        None = 0
        UP = 1
        UP_UP = 10
        UP_Flat_Down = 20
        UP_Flat = 30
        Down = 39
        Down_Down = 40
        Down_Flat_Up = 50
        Down_Flat = 60
        Flat_Flat = 70
        Flat_UP = 71
        Flat_Down = 72
        Custom_Pattern = 99
    End Enum
    Public Enum EnumRenkoStyle
        Normal = 0
        Low_From_Previous_Bar_If_Current_Above_Open = 1
        Low_From_Previous_Bar_If_Current_Below_Open = 2
        Lowest_Between_Previous_And_Current_Bar_If_Current_Above_Open = 3
        Lowest_Between_Previous_And_Current_Bar_If_Current_Below_Open = 4
    End Enum
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price type to use when determining if the renko line/brick is created.", Order:=-5), Attributes.FormSeparator("Price & Selection")>
    Public Property Price_Type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the method and or behavior of price calculation. Visit stockcharts.com for details on Renko, Kagi & Yin and Yang", Order:=-5)>
    Public Property Calculation_Style As EnumRenkoStyle
    ''' <summary>
    ''' Marked as a display trigger. GetDataFormDisplayRules matches this name as a literal string,
    ''' so renaming the property stops the show and hide switching.
    ''' </summary>
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the method used to determine the Renko brick sizes. If you are not familiar with these terms please search on the term Renko to learn more."), Attributes.FormDisplayTrigger, Attributes.FormSeparator("Brick Size")>
    Public Property Brick_Size_Selection_Method As Enums.EnumATRBasedContraintSelection = Enums.EnumATRBasedContraintSelection.Average_True_Range
    <System.ComponentModel.DataAnnotations.Display(Description:="In money terms, defines the size of move required to constitute an UP or DOWN movement.")>
    Public Property Absolute_Brick_Size As Decimal = 0.2
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the minimum brick size when using dynamic sizing such as Average True Range.")>
    Public Property Minimum_Brick_Size As Decimal = 0
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the maximum brick size when using dynamic sizing such as Average True Range.")>
    Public Property Maximum_Brick_Size As Decimal = 0
    <System.ComponentModel.DataAnnotations.Display(Description:="Amount to adjust the ATR value by. Example : if you wanted bricks size to be half of ATR use .5.")>
    Public Property Average_True_Range_Factor As Decimal = 1
    <System.ComponentModel.DataAnnotations.Display(Description:="CH = Current High , PL = Previous Low , CL = Current Low , PC = Previous Close")>
    Public Property ATR_Type As Data.HistoricalDataPoint.EnumTrueRangeType = Nothing
    ''' <summary>
    ''' Only Brick_Size_Selection_Method produces rules. Absolute_Size shows Absolute_Brick_Size and
    ''' hides the four ATR-related fields, and any other method swaps the two lists. Any other name
    ''' returns an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim DR As New Rules.DataFormDisplayRule
        Dim ShowList As New List(Of String)
        Dim HideList As New List(Of String)
        Select Case PropertyName
            Case "Brick_Size_Selection_Method"
                ShowList.Add("Absolute_Brick_Size")
                HideList.AddRange({"Average_True_Range_Factor", "Maximum_Brick_Size", "Minimum_Brick_Size", "ATR_Type"})
                Select Case Brick_Size_Selection_Method
                    Case Enums.EnumATRBasedContraintSelection.Absolute_Size
                        DR.ShowProperties.AddRange(ShowList)
                        DR.HideProperties.AddRange(HideList)
                    Case Else
                        DR.ShowProperties.AddRange(HideList)
                        DR.HideProperties.AddRange(ShowList)
                End Select
        End Select
        Return DR
    End Function
    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Appends the codes k, t, r, p and a to the symbol, for sizing method, absolute size,
            ' ATR factor, price type and ATR type. Trim then removes outer spaces.
            Return (Symbol &
                        String.Format(" k({0}) t({1}) r({2}) p({3}) a({4})",
                                      DataHelper.EnumToTitle(Brick_Size_Selection_Method),
                                      Absolute_Brick_Size,
                                      Average_True_Range_Factor,
                                      DataHelper.EnumToTitle(Price_Type),
                                      DataHelper.EnumToTitle(ATR_Type))).Trim
        End Get
    End Property
    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first so that repeated validation does not keep old messages.
        Errors.Clear()
        If Average_True_Range_Factor = 0 Then Errors.Add("Average True Range Factor can not equal zero.")
        Return Not Errors.HasErrors
    End Function
    ''' <summary>
    ''' Returns True whatever the settings.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
''' <summary>
''' Because it implements the display-rule interface again, calls made through the interface reach
''' this class's GetDataFormDisplayRules rather than the base one.
''' </summary>
<Serializable> _
Public NotInheritable Class RenkoInput
    Inherits RenkoBaseInput
    Implements Interfaces.IGenerateDataFormDisplayRules
    <System.ComponentModel.DataAnnotations.Display(Order:=-4), Attributes.FormSeparator("Price & Selection")>
    Public Property Look_Back As Int32
    <System.ComponentModel.DataAnnotations.Display(Order:=-1), Attributes.FormSeparator("Buy Pattern"), Attributes.FormDisplayTrigger>
    Public Property Buy_Pattern As EnumRenkoPatterns = EnumRenkoPatterns.UP
    ''' <summary>
    ''' Converted only when Buy_Pattern is Custom_Pattern, so the default "Flat,Up" becomes "0,1".
    ''' </summary>
    <System.ComponentModel.DataAnnotations.Display(Description:="Comma separated values used to match pattern in Renko line data.Valid values are Down, Up , Flat used in any order with no list limit. Custom pattern must be selected in order to use your own patterns.", Order:=-1)>
    Public Property Custom_Buy_Pattern As String = "Flat,Up"
    <System.ComponentModel.DataAnnotations.Display(Order:=-1), Attributes.FormSeparator("Sell Pattern"), Attributes.FormDisplayTrigger>
    Public Property Sell_Pattern As EnumRenkoPatterns = EnumRenkoPatterns.Down
    <System.ComponentModel.DataAnnotations.Display(Description:="Comma separated values used to match pattern in Renko line data.Valid values are Down, Up , Flat used in any order with no list limit. Custom pattern must be selected in order to use your own patterns.", Order:=-1)>
    Public Property Custom_Sell_Pattern As String = "Flat,Down"
 
    ''' <summary>
    ''' Starts from the base rule so brick-size switching still applies. Custom_Pattern then shows
    ''' the matching custom text field, and any other pattern choice hides it.
    ''' </summary>
    Public Shadows Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim DR As Rules.DataFormDisplayRule = MyBase.GetDataFormDisplayRules(PropertyName)
        Dim ShowList As New List(Of String)
        Dim HideList As New List(Of String)
        Select Case PropertyName
            Case "Buy_Pattern"
                ShowList.Add("Custom_Buy_Pattern")
                Select Case Buy_Pattern
                    Case EnumRenkoPatterns.Custom_Pattern
                        DR.ShowProperties.AddRange(ShowList)
                    Case Else
                        DR.HideProperties.AddRange(ShowList)
                End Select
            Case "Sell_Pattern"
                ShowList.Add("Custom_Sell_Pattern")
                Select Case Sell_Pattern
                    Case EnumRenkoPatterns.Custom_Pattern
                        DR.ShowProperties.AddRange(ShowList)
                    Case Else
                        DR.HideProperties.AddRange(ShowList)
                End Select
        End Select
        Return DR
    End Function
    ''' <summary>
    ''' None yields Nothing, so there is no sell pattern to match. Custom_Pattern converts the
    ''' user's text, and any other choice converts the enum name.
    ''' </summary>
    Friend Function GetSellPattern() As String
        Select Case Sell_Pattern
            Case EnumRenkoPatterns.None
                Return Nothing
            Case EnumRenkoPatterns.Custom_Pattern
                Return ConvertPatternFromString(Custom_Sell_Pattern)
            Case Else
                Return ConvertPattern(Sell_Pattern)
        End Select
    End Function
    ''' <summary>
    ''' The same mapping as GetSellPattern, for the buy side.
    ''' </summary>
    Friend Function GetBuyPattern() As String
        Select Case Buy_Pattern
            Case EnumRenkoPatterns.None
                Return Nothing
            Case EnumRenkoPatterns.Custom_Pattern
                Return ConvertPatternFromString(Custom_Buy_Pattern)
            Case Else
                Return ConvertPattern(Buy_Pattern)
        End Select
    End Function
    Friend Function ConvertPattern(ByVal e As EnumRenkoPatterns) As String
        Return ConvertPatternFromString(e.ToString)
    End Function
    ''' <summary>
    ''' Lowercasing first makes the words match in any case, and underscores become commas last.
    ''' Other words stay lowercased as written and spaces are kept, so "Flat, Up" gives "0, 1". The
    ''' text must not be Nothing.
    ''' </summary>
    Friend Function ConvertPatternFromString(ByVal e As String) As String
        Return e.ToString.ToLower.Replace("down", "-1").Replace("up", "1").Replace("flat", "0").Replace("_", ",")
    End Function
    ''' <summary>
    ''' The base IsValid is not called, so the factor check is repeated here. Equal patterns are
    ''' rejected, including both None (both Nothing) or custom "Up" against UP, since both give "1".
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()

        If GetBuyPattern = GetSellPattern() Then
            Errors.Add("Patterns cannot be the same.")
        End If
        If Average_True_Range_Factor = 0 Then Errors.Add("Average True Range Factor can not equal zero.")
        Return Not Errors.HasErrors
    End Function
    ''' <summary>
    ''' True when at least one side converts to a pattern; both None gives False.
    ''' </summary>
    Public Function HasPatterns() As Boolean
        Return GetSellPattern() <> Nothing OrElse GetBuyPattern() <> Nothing
    End Function
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
