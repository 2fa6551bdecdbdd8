' Holds the user-editable settings for spreading an order across several price levels (direction,
' style, level count, spacing, offsets and price action type) and steers how the data form
' presents them. The constructor sets the defaults. GetDataFormDisplayRules toggles dependent
' fields whenever a trigger property changes, using IsFrom_Custom_Price to detect custom-price
' styles. GetImageDisplayDetailsPerForm gives the form a blank 400x400 bitmap kept in bmp, which
' Dispose later releases. GetCustomDataFormList builds its choices from GetTemplateFiles, and
' GetInitialPriceOffset chooses between the raw offset and a market-derived one.
Imports System.IO
Imports System.Drawing
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Extensions
Imports garleDor.Addin

<Serializable>
Public Class OrderPlacementDistributedInput
    Inherits OrderAdjustmentInput
    Implements Interfaces.ICreateCustomDataFormList, Interfaces.IGenerateDataFormDisplayRules, Interfaces.IRequestFormLevelImageRedraw
    Public Event OnRequestFormLevelImageRedraw As Interfaces.IRequestFormLevelImageRedraw.OnRequestFormLevelImageRedrawEventHandler Implements Interfaces.IRequestFormLevelImageRedraw.OnRequestFormLevelImageRedraw


    ''' <summary>
    ''' Errors from the base Dispose are swallowed so that the bitmap is still released afterwards.
    ''' Setting bmp to Nothing makes a second Dispose call skip it.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            MyBase.Dispose(disposing)
        Catch ex As Exception

        End Try
        'Safely dispose of managed resources in this override
        Try
            If bmp IsNot Nothing Then
                bmp.Dispose()
                bmp = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The defaults place orders directly, deactivate the source leg, cut both associations, and
    ''' take the price type from the current order leg.
    ''' </summary>
    Public Sub New()
        Deactive_Associated_Leg = True
        Disassociate_With_Orignal_Order = True
        Disassociate_With_Orignal_Robot_Order_Info = True
        Order_Directive = EnumOrderDirective.Place_Orders_Directly
        Total_Levels = 3

        Price_Action_Type_Style = EnumPriceActionTypeStyle.Current_Order_Leg
        Absolute_Spacing = 0.1

    End Sub
    Enum EnumOrderDirective
        Place_Orders_By_Adding_To_Current_leg
        Place_Orders_By_Adding_To_Root_leg
        Place_Orders_Directly
    End Enum
    Enum EnumDistributionStyle
        Linear

        Pyramid

    End Enum
    Enum EnumDistributionDirection
        Descending
        Ascending
    End Enum

    ''' <summary>
    ''' Values are grouped by tens: 0-3 are limit, 10-13 are stop, 20-23 are stop-limit and 30-32
    ''' use a custom price. Within the first three groups the last digit picks ASK, BID, PRICE or
    ''' MID. The names matter beyond their values: IsFrom_Custom_Price and the STOP_LIMIT display
    ''' rule both match on the name text, so renaming a member changes behavior.
    ''' </summary>
    Enum EnumPriceActionTypeStyle
        Current_Order_Leg = 99
        Limit_At_ASK = 0
        Limit_At_BID = 1
        Limit_At_PRICE = 2
        Limit_At_MID = 3

        Stop_At_ASK = 10
        Stop_At_BID = 11
        Stop_At_PRICE = 12
        Stop_At_MID = 13


        Stop_Limit_At_ASK = 20
        Stop_Limit_At_BID = 21
        Stop_Limit_At_PRICE = 22
        Stop_Limit_At_MID = 23

        Stop_Limit_From_Custom_Price = 30
        Limit_From_Custom_Price = 31
        Stop_From_Custom_Price = 32
    End Enum

    Enum EnumIfMarketPriceAction
        FROM_BID = 100
        FROM_PRICE = 101
        FROM_ASK = 102
        FROM_MID = 105
    End Enum
    ''' <summary>
    ''' Holds the bitmap most recently handed to the form. Each call to
    ''' GetImageDisplayDetailsPerForm replaces it, and Dispose frees whichever one is current.
    ''' </summary>
    Dim bmp As Bitmap
    Public Overrides Function GetImageDisplayDetailsPerForm(_AddinClassInfo As AddinClassInfo) As ImageDisplayDetails
        Dim R = DataHelper.GetImageDisplayDetailsPerForm(_AddinClassInfo, Me)
        ' DirectBitmap mode means the form draws R.Bitmap itself, so the bitmap assigned below is
        ' what appears.
        R.ImageSourceMode = ImageDisplayDetails.EnumImageSourceMode.DirectBitmap
        bmp = New Bitmap(400, 400)
        With Graphics.FromImage(bmp)
            .Clear(System.Drawing.Color.Transparent)
        End With
        R.Bitmap = bmp
        Return R
    End Function

    Public Overrides Function GetIconName(_AddinClassInfo As AddinClassInfo) As String

        Return "Addin_Order.png"
    End Function
    <Display(Name:="Deactivate Order Leg",
        Description:=("Disables order leg from further actions. Yet it will continue to process child orders. Suggested setting is 'True'."))>
    <Attributes.FormSeparator("Behavior")>
    Public Property Deactive_Associated_Leg As Boolean

    <Display(Description:="Disassociates new order with previous spawning order. Suggested setting is 'True'.")>
    Public Property Disassociate_With_Orignal_Order As Boolean

    <Display(Description:="Disassociates new order with previous spawning robot order. Suggested setting is 'True'.")>
    Public Property Disassociate_With_Orignal_Robot_Order_Info As Boolean

    <Attributes.FormDisplayTrigger>
    Public Property Order_Directive As EnumOrderDirective

    <Display(Description:="Specifies how orders are distributed at price levels.")>
    <Attributes.FormDisplayTrigger()>
    <Attributes.FormDisplayReDrawFormLevelImageTrigger>
    <Attributes.FormSeparator("Distribution Details")>
    Public Property Distribution_Style As EnumDistributionStyle

    ''' <summary>
    ''' Defaults to 0 while the base ratio defaults to 1. Only negative input is corrected, so
    ''' setting -0.2 stores 0 and there is no upper bound.
    ''' </summary>
    Private _Pyramid_Apex_Ratio As Decimal = 0
    <Display(Description:="Specifies ratio of the order at the base of the Pyramid distribution style. A setting of .5 , means that 50% of the orders will reside at the base of the distribution.")>
    Public Property Pyramid_Apex_Ratio As Decimal
        Set(value As Decimal)
            If value < 0 Then value = 0
            _Pyramid_Apex_Ratio = value
        End Set
        Get
            Return _Pyramid_Apex_Ratio
        End Get
    End Property

    Private _Pyramid_Base_Ratio As Decimal = 1
    <Display(Description:="Specifies ratio of the order at the base of the Pyramid distribution style. A setting of .5 , means that 50% of the orders will reside at the base of the distribution.")>
    Public Property Pyramid_Base_Ratio As Decimal
        Set(value As Decimal)
            ' The same clamp as the apex ratio applies here: negatives become 0 and larger values
            ' pass through unchanged.
            If value < 0 Then value = 0
            _Pyramid_Base_Ratio = value
        End Set
        Get
            Return _Pyramid_Base_Ratio
        End Get
    End Property


    <Display(Description:="Specifies the direction of order distribution.")>
    <Attributes.FormDisplayReDrawFormLevelImageTrigger>
    Public Property Distribute_Direction As EnumDistributionDirection
    <Display(Description:="Specifies total price levels. example total shares equal to 300, 3 price levels with a linear type will place an order of 100 shares at each level. If value is less than 1, no distribution will occur.")>
    Public Property Total_Levels As Integer

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property
    <Display(Description:="Automatically inverts distribution direction and quantity for orders SHORT.")>
    Public Property Auto_Invert_Direction As Boolean

    <Display(Description:="Specifies the price action type or to use price type from source.")>
    <Attributes.FormDisplayTrigger>
    Public Property Price_Action_Type_Style As EnumPriceActionTypeStyle
    <Display(Description:="Specifies the price to start from when the 'Price Action Type Style' requires a custom starting price.")>
    Public Property Custom_Start_Price As Decimal

    <Display(Description:="Applies additional offset to limit price when using a 'STOP_LIMIT' price action type.")>
    Public Property Limit_Offset As Decimal
    ''' <summary>
    ''' This unit field and the two below pair with the amount just above them and are passed along
    ''' with it, as GetInitialPriceOffset does for the initial offset.
    ''' </summary>
    Public Property Limit_Offset_Unit As Enums.EnumAmountUnit

    <Display(Description:="Specifies the space between price levels.")>
    Public Property Absolute_Spacing As Decimal
    Public Property Absolute_Spacing_Unit As Enums.EnumAmountUnit
    <Display(Description:="Applies additional offset to starting point of distribution.")>
    Public Property Initial_Price_Offset As Decimal
    Public Property Initial_Price_Offset_Unit As Enums.EnumAmountUnit


    <Attributes.FormSeparator("Security & Control")>
    <Attributes.HideFormMember>
    <Display(Description:="Appends permission based services to order.")>
    Public Property Permission_Request_Type As Security.PermissionRequest.EnumRequestType


    <Attributes.HideFormMember>
    Public Property Target As EnumTargetOrder


    ''' <summary>
    ''' Compares the enum name case-insensitively. For example, Stop_Limit_From_Custom_Price becomes
    ''' "STOP_LIMIT_FROM_CUSTOM_PRICE", which matches, while Limit_At_MID does not. An undefined
    ''' numeric value converts to digits and never matches.
    ''' </summary>
    Friend Function IsFrom_Custom_Price() As Boolean
        Return Me.Price_Action_Type_Style.ToString.ToUpper.Contains("From_Custom_Price".ToUpper)
    End Function
    ''' <summary>
    ''' Starts from the base class rules and adds toggles only for the property that changed. With
    ''' Stop_Limit_At_BID, the limit-offset fields get a true condition, Initial_Price_Offset_Unit
    ''' gets true and Custom_Start_Price gets false. With Stop_Limit_From_Custom_Price, the
    ''' limit-offset fields stay true, while the other two conditions swap.
    ''' </summary>
    Public Overridable Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim r = MyBase.GetDataFormDisplayRules(PropertyName)
        ' Matches is never filled or read.
        Dim Matches As New List(Of String)
        Dim rule As New List(Of String)
        Select Case PropertyName
            Case "Price_Action_Type_Style"
                rule.AddRange({"Limit_Offset", "Limit_Offset_Unit"})
                r.AddToogleType(rule, Price_Action_Type_Style.ToString.ToUpper.Contains("STOP_LIMIT"))
                Dim _rule As New List(Of String)
                _rule.AddRange({"Initial_Price_Offset_Unit"})
                r.AddToogleType(_rule, Not IsFrom_Custom_Price())

                Dim _rule2 As New List(Of String)
                _rule2.AddRange({"Custom_Start_Price"})
                r.AddToogleType(_rule2, IsFrom_Custom_Price)
            ' Order_Directive is a display trigger but adds no toggles of its own, so only the
            ' base rules apply.
            Case "Order_Directive"


            Case "Distribution_Style"


                ' The pyramid ratios only matter to the Pyramid style, so their toggle follows
                ' Distribution_Style and they are false under Linear.
                rule.AddRange({"Pyramid_Base_Ratio", "Pyramid_Apex_Ratio"})
                r.AddToogleType(rule, Distribution_Style = EnumDistributionStyle.Pyramid)


        End Select
        Return r

    End Function
    ''' <summary>
    ''' Interval and Time_Span are overridden only to keep the values in local fields and hide them
    ''' from the form. Nothing else in this class reads them.
    ''' </summary>
    Private _Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <Attributes.HideFormMember>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
        Set(value As Data.HistQuoteDataBaseRequest.EnumBarInterval)
            _Interval = value
        End Set
        Get
            Return _Interval
        End Get
    End Property
    Private _Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    <Attributes.HideFormMember>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
        Set(value As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value
        End Set
        Get
            Return _Time_Span
        End Get

    End Property
    ''' <summary>
    ''' Returns True for every configuration, without inspecting any setting.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Lists only the top level of the order views folder, matching "*.ids_Order". Any exception,
    ''' such as a missing folder, yields an empty list, so callers never see a failure here.
    ''' </summary>
    Public Function GetTemplateFiles() As List(Of FileInfo)
        Dim R As List(Of FileInfo)
        Try
            R = IO.Directory.GetFiles(MyBase.garleDor.SystemInfo.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.AddinUserDataViewsOrder), "*.ids_Order").Select(Function(f) New System.IO.FileInfo(f)).ToList
        Catch ex As Exception
            R = New List(Of FileInfo)
        End Try

        Return R
    End Function

    ''' <summary>
    ''' PropertyName is ignored, so every property that asks for a custom list receives the same
    ''' template files. The key is the full path and the display text is the file name.
    ''' </summary>
    Public Function GetCustomDataFormList(ByVal PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Return (From f In GetTemplateFiles() Select New KeyValuePair(Of String, String)(f.FullName, f.Name)).ToList
    End Function

    ''' <summary>
    ''' In custom-price styles the offset is returned unchanged and its unit is ignored, which
    ''' matches the display rule that sets Initial_Price_Offset_Unit's toggle to false there.
    ''' Otherwise MarketMath derives the result from the quote's last trade, using the offset and
    ''' its unit.
    ''' </summary>
    Friend Function GetInitialPriceOffset(q As Quote) As Decimal
        If IsFrom_Custom_Price() Then Return Me.Initial_Price_Offset Else Return MarketMath.GetOffsetPrice(q.lastTrade, Me.Initial_Price_Offset, Me.Initial_Price_Offset_Unit, q)
    End Function
End Class
