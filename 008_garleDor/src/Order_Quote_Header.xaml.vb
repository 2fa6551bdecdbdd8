' Hosts a symbol picker and a quote view, and keeps a private copy of the current quote that it
' binds to the view and announces through OnQuoteChanged. A symbol can arrive two ways: picked in
' SymbolInput, which goes straight to UpdateQuote, or typed into the Symbol text box, where Enter
' or losing focus builds a new Quote from the text. The trueQuoteView flag decides whether a typed
' symbol may replace one that came from the picker. Symbol selector setting changes from
' SymbolInput are forwarded to listeners and recolour the text box. A converter at the end turns a
' bound string into an image source.
Imports System.ComponentModel

Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports HtmlAgilityPack
Imports garleDor.Interfaces
Imports Components
Imports System.Windows.Data
Imports garleDor.Abstracts

Public NotInheritable Class Order_Quote_Header
    Inherits UserControl
    Implements IQuote
    Implements IDisposable

    Public Delegate Sub OnBeforeSymbolSelectorSettingConfigureEventHandler(e As SymbolSelectorSetting)
    Public Delegate Sub OnSymbolSelectorSettingChangedEventHandler(e As SymbolSelectorSetting)

#Region "event Auto Implemented Properties"
    Public WithEvents SymbolInput As New QuoteEntry

    Private WithEvents QuoteView1 As New QuoteView


    Public Event OnSymbolSelectorSettingChanged As OnSymbolSelectorSettingChangedEventHandler


    Public Event OnBeforeSymbolSelectorSettingConfigure As OnBeforeSymbolSelectorSettingConfigureEventHandler


#End Region

    Private Property ShowSymbolSelector As Visibility
        Get
            Return SymbolInput.ShowMulitpleSymbolSelector
        End Get
        Set(value As Visibility)
            SymbolInput.ShowMulitpleSymbolSelector = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the picker's visibilities before it is added to panelSymbol: the lookup and
    ''' multiple-symbol selector are shown, and its add button, label and input box are collapsed.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        With SymbolInput
            .SymbolInputVisibility = Visibility.Visible
            .ShowOptionsSymbolLookUp = Visibility.Visible



            .ShowMulitpleSymbolSelector = Visibility.Visible


            .AddButton = Visibility.Collapsed
            .ShowLabel = Visibility.Collapsed
            .ShowInputBox = Visibility.Collapsed
        End With
        Me.panelSymbol.Children.Add(Me.SymbolInput)

        Me.PanelQuoteView.Children.Add(Me.QuoteView1)

    End Sub

    ''' <summary>
    ''' Detaches QuoteView1 from this control's panel, but the QuoteView property still returns it,
    ''' so it can be placed in another container.
    ''' </summary>
    Public Sub RemoveQuoteViewFromParent()
        Me.PanelQuoteView.Children.Clear()
    End Sub


#Region "private"
    Private _quote As New Abstracts.Quote
    Public Property Quote As Abstracts.Quote Implements IQuote.Quote
        Get
            Return Me._quote
        End Get
        Set(ByVal Value As Abstracts.Quote)

            ' The assigned value is kept only briefly, because UpdateQuote replaces _quote with a
            ' copy.
            Me._quote = Value
            Me.UpdateQuote(Me._quote)
        End Set
    End Property
    Public ReadOnly Property QuoteView As QuoteView
        Get
            Return Me.QuoteView1
        End Get
    End Property

    ''' <summary>
    ''' Set to True when a symbol comes from SymbolInput and reset to False on Enter. While it is
    ''' True, OnGlobalSymbolChange_sub does not rebuild the quote from the text box.
    ''' </summary>
    Private trueQuoteView As Boolean = False

    Friend Sub UpdateQuote(ByVal q As Abstracts.Quote)

        ' In Visual Basic, a string compared with Nothing using = is also equal when it is empty,
        ' so both null and "" hide the view and show a single space.
        If q.symbol = Nothing Then
            Me.Symbol.Text = " "
            Me.QuoteView1.Visibility = Visibility.Collapsed
        Else
            Me.Symbol.Text = q.symbol
            Me.QuoteView1.Visibility = Visibility.Visible
        End If
        ' The view is bound to a copy, but OnQuoteChanged is raised with the caller's q.
        _quote = q.Copy

        Me.QuoteView1.Bind(_quote)
        RaiseEvent OnQuoteChanged(q)
    End Sub


    Private Sub OnBeforeSymbolSelectorSettingConfigure_sub(ByVal A As SymbolSelectorSetting) Handles SymbolInput.OnBeforeSymbolSelectorSettingConfigure
        RaiseEvent OnBeforeSymbolSelectorSettingConfigure(A)
    End Sub

    Private Sub OnSymbolChange_sub(q As Abstracts.Quote) Handles SymbolInput.OnSymbolChange
        trueQuoteView = True
        'carica abstract
        UpdateQuote(q)
    End Sub

    Private Sub OnGlobalSymbolChange_sub()
        If trueQuoteView = False Then
            UpdateQuote(New Abstracts.Quote(Symbol.Text))
        End If
    End Sub

    Private Sub Symbol_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Symbol.LostFocus
        ' Leaving the box without editing it does nothing. For example, if the quote symbol is
        ' "ABC" and the text is "ABC", there is no rebuild.
        If Quote.symbol = Symbol.Text Then
            Return
        End If
        OnGlobalSymbolChange_sub()
    End Sub

    Private Sub _KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Symbol.KeyDown
        Select Case e.Key
            Case Key.Enter
                trueQuoteView = False
                OnGlobalSymbolChange_sub()
            Case Else
        End Select
    End Sub

#End Region

    Private Sub Order_Quote_Header_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps the quote view as tall as the header whenever the header is resized.
        QuoteView1.Height = e.NewSize.Height
    End Sub

    ''' <summary>
    ''' A null setting leaves the box unchanged. Disabled gives white with no tooltip; enabled with
    ''' ApplySymbolDirectly gives light blue; any other enabled setting gives orange.
    ''' </summary>
    Public Sub UpdateTestBoxVisualState(e As SymbolSelectorSetting)
        If e IsNot Nothing Then
            If Not e.Enabled Then
                Me.Symbol.Background = New SolidColorBrush(Colors.White)
                Me.Symbol.ToolTip = ""
            Else
                If e.ApplySymbolDirectly Then
                    Me.Symbol.Background = New SolidColorBrush(Colors.LightBlue)
                    Me.Symbol.ToolTip = "Symbol was set directly by symbol selector."
                Else

                    ' {rgba(255, 177, 63, 1)}

                    Me.Symbol.Background = New SolidColorBrush(Color.FromRgb(255, 177, 63))
                    Me.Symbol.ToolTip = "Symbol will be dynamically set when order is placed."
                End If
            End If
        End If
    End Sub

    Private Sub OnSymbolSelectorSettingChanged_sub(e As SymbolSelectorSetting) Handles SymbolInput.OnSymbolSelectorSettingChanged
        ' Listeners are notified before the text box is recoloured.
        RaiseEvent OnSymbolSelectorSettingChanged(e)
        UpdateTestBoxVisualState(e)
    End Sub

    Private disposedValue As Boolean

    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' The panels are cleared before their children are disposed.
                Me.panelSymbol.Children.Clear()
                Me.PanelQuoteView.Children.Clear()
                Me.QuoteView1.Dispose()
                Me.SymbolInput.Dispose()
            End If
        End If
        ' Set even when disposing is False, so any later call does nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Event OnQuoteChanged(ByVal q As Abstracts.Quote) Implements IQuote.OnQuoteChanged

End Class

Public NotInheritable Class BrokerTypeToImage
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Global.System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim s As String = String.Format("pack://application:,,,/Resources/Graphics/BROKER_{0}_16.png", "garleDor")
        ' The bound value is passed to ConvertFromString, so it must be a string the image source
        ' converter accepts.
        Return New ImageSourceConverter().ConvertFromString(value)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Global.System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only: nothing is written back to the source.
        Return DependencyProperty.UnsetValue
    End Function
End Class
