' Shows a single intra-day statistic for a ticker the user types in. The button handler checks the
' symbol text, requests today's five-minute OHLC chain and passes it to Analysis. Analysis returns
' text only once the chain reports its data ready; otherwise the handler shows a fallback message
' in TextBox1.
Imports System.Windows
Imports System.Windows.Media
Imports garleDor.ION_DataProvider
Imports garleDor.Data

Public NotInheritable Class Ticker_Analysis
    Inherits garleDor.Addin.AddInPlatformWindow
#Region " Constructors & Custom Variables "

    Private _AddinInfo As garleDor.Addin.AddinClassInfo
    Private _AddInWindowSetup As Abstracts.WindowsSetup

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TextBlock1.Text = ""
    End Sub

#End Region

#Region " Place your Addin Variables Here "

#End Region

#Region " MUST OVERRIDE PROPERTIES "

    ' This is a MUST OVERRIDE Proproerty.
    Public Overrides ReadOnly Property Icon() As ImageSource
        Get
            Return _
                CType(New ImageSourceConverter().ConvertFromString("/Resources/Graphics/Tester.png"), ImageSource)
        End Get
    End Property

    ' This is a MUST OVERRIDE Proproerty.
    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New garleDor.Addin.AddinClassInfo
                With _AddinInfo
                    .UniqueGUID = "9DA1B30F-D117-4F8A-8517-1B77D4427381"
                    .Title = Windowsetup.Title
                    .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Win_Form

                End With
            End If
            Return _AddinInfo

        End Get
    End Property

    Public Overrides ReadOnly Property WindowSetup() As Abstracts.WindowsSetup
        Get
            If _AddInWindowSetup Is Nothing Then
                _AddInWindowSetup = New Abstracts.WindowsSetup
                With _AddInWindowSetup
                    .Width = 400
                    .Height = 450
                    ' Inside the With block .Height and .Width already hold 450 and 400, so the
                    ' minimum size equals the fixed size.
                    .MinHeight = .Height
                    .MinWidth = .Width
                    .CanResize = False
                    .SavesToLayout = True
                    .Title = "Sample : Intra-day Ticker Analysis"
                    ' Uses the same value as UniqueGUID in AddinInfo.
                    .ItemGUID = "9DA1B30F-D117-4F8A-8517-1B77D4427381"
                End With
            End If
            Return _AddInWindowSetup
        End Get
    End Property

#End Region

#Region " Some dev specific code "

#End Region
    ''' <summary>
    ''' Returns Nothing rather than an empty string when the chain is not ready, and the caller
    ''' turns that into a fallback message.
    ''' </summary>
    Private Function Analysis(ByVal dHC As HistoricalDataPointChain) As String
        If dHC.IsDataReady Then
            Dim txt As String
            ' Appending to an unassigned String works because VB treats Nothing as empty in &, so
            ' txt ends up as one line with the full-size average.
            txt &= "Average Candle Size - " & AverageCandleSize.GetAverageCandleSize(AverageCandleSizeInput.EnumCandleSizeType.Candle_Full_Size, dHC) & ControlChars.CrLf
            Return txt

        End If
        Return Nothing
    End Function


    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        ' Only text that parses as a number is rejected, e.g. "123" or "1.5". Empty text is not
        ' numeric and passes through to the data request.
        If IsNumeric(Symbol.Text) Then
            MessageBox.Show("Please enter valid symbol.")
            Exit Sub
        End If

        Dim Interval = HistQuoteDataBaseRequest.EnumBarInterval.Min5
        Dim dHCHist As HistoricalDataPointChain = garleDor.Data.OHLC(Symbol.Text, Interval, HistQuoteDataBaseRequest.EnumBarTimeSpan.Today)

        Dim txt = Analysis(dHCHist)

        ' VB's = on strings treats Nothing and "" as equal, so an empty result also gets the
        ' fallback text.
        If txt = Nothing Then
            txt = "Data is not ready yet or available."
        End If

        TextBox1.Text = txt
    End Sub
End Class
