Imports garleDor.Abstracts

Public Class Tester
    Inherits Addin.AddInPlatformWindow

    Public Overrides ReadOnly Property Icon As System.Windows.Media.ImageSource
        Get
            ' Nothing caches the result, so each read of Icon creates a new converter and a new
            ' ImageSource from the path string.
            Return New System.Windows.Media.ImageSourceConverter().ConvertFromString("/Resources/Graphics/Tester.png")
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until AddinInfo is first read.
    ''' </summary>
    Private _AddinInfo As Addin.AddinClassInfo
    ''' <summary>
    ''' Built once on first access. The title comes from WindowSetup, so both show the same text.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New Addin.AddinClassInfo
                With _AddinInfo
                    .UniqueGUID = "97F37A03-3550-4302-8598-E89F65FCC754"
                    ' Reading WindowSetup here builds it if it does not exist yet, so the title is
                    ' available whichever property is read first.
                    .Title = WindowSetup.Title
                    .AddinType = Addin.AddinClassInfo.EnumAddinType.Platform_Window_Content
                End With
            End If
            Return _AddinInfo
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until WindowSetup is first read, either directly or through AddinInfo.
    ''' </summary>
    Private _WindowSetup As WindowsSetup
    Public Overrides ReadOnly Property WindowSetup As WindowsSetup
        Get
            If _WindowSetup Is Nothing Then
                _WindowSetup = New WindowsSetup
                With _WindowSetup
                    .Width = 300
                    .Height = 300
                    .MinHeight = 300
                    .MinWidth = 300
                    ' Width and height equal their minimums and CanResize is False, so no size
                    ' other than 300 by 300 is requested.
                    .CanResize = False
                    .SavesToLayout = True
                    .Title = "Sample : Custom Order Window"
                    ' Same value as AddinInfo.UniqueGUID.
                    .ItemGUID = "97F37A03-3550-4302-8598-E89F65FCC754"
                End With
            End If
            Return _WindowSetup
        End Get
    End Property


    Private Sub Button1_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Button1.Click
        ' Only whole numbers within Integer range are accepted as a share count.
        Dim Quantity As Integer
        ' Under these styles, leading and trailing spaces, a sign and group separators pass, so in
        ' a culture that groups with commas "1,000" gives 1000 and "-5" gives -5. "1.5" and "abc"
        ' fail and end the handler before any Order is built.
        If Integer.TryParse(Shares.Text, Globalization.NumberStyles.Integer Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, Quantity) = False Then
            Windows.MessageBox.Show("Please enter shares as a number.")
            Exit Sub
        End If
        Dim Order As New Order
        With Order
            ' The symbol text is copied as typed, with no trimming or check here.
            .Quote.symbol = Symbol.Text
            .orderedQuantity = Quantity
            ' Every order from this window is a day market buy.
            .priceType = Abstracts.OrderBase.EnumPriceType.Market
            .orderAction = Abstracts.OrderBase.enumOrderAction.Buy
            .orderTerm = Abstracts.OrderBase.EnumOrderTerm.Day
            .accountID = Order.GetPracticeAccountID() 'text as a practice account
        End With
        ' The else branch reads Errors(0), so it relies on an invalid order having at least one
        ' error entry.
        If Order.IsValid = True Then
            Me.garleDor.Order.PlaceOrder(Order)
            ' This confirmation shows only after PlaceOrder returns without throwing.
            Windows.MessageBox.Show("Order was placed!")
        Else
            ' Only the first validation error is shown.
            Windows.MessageBox.Show("Order was not placed! " & Order.Errors(0).Problem)
        End If
    End Sub

End Class
