Imports garleDor.Data
Imports garleDor.Addin
Imports garleDorAddinExtensionLIB.General
Imports System.Windows.Media
''' <summary>
''' Defaults to a simple moving average over 12 bars.
''' </summary>
Public NotInheritable Class QstickIndicatorInput : Inherits GenericTechincalInput


    Sub New()
        Me.Moving_Average_Type = DataHelper.MovingAverageList.Sma
        Me.Period = 12
        Me.Period_Color = MyBase.GetPen(Colors.DarkOrange, 1)
    End Sub

    Public Property Moving_Average_Type As DataHelper.MovingAverageList

    Private _Period As Integer
    ''' <summary>
    ''' Stored in a plain backing field with no range check, so a zero or negative period is passed
    ''' straight to the moving average call.
    ''' </summary>
    Public Overrides Property Period As Integer
        Get
            Return _Period
        End Get
        Set(ByVal value As Integer)
            _Period = value
        End Set
    End Property
    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' The trailing space inside the format string is removed by Trim; if Symbol is empty,
            ' the leading space goes too.
            Return (Me.Symbol & String.Format(" t({0}) ", DataHelper.EnumToTitle(Moving_Average_Type))).Trim()
        End Get
    End Property


End Class
''' <summary>
''' Exposes the add-in's descriptive metadata and computes the indicator for a QstickIndicatorInput,
''' returning a single line series of averaged close-minus-open values or an error.
''' </summary>
Public NotInheritable Class QstickIndicator
    Inherits TechnicalBase

    Private _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' Built on first read and cached in _Info, so every later read returns the same
            ' instance.
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Qstick Indicator"
                    .Description = "Calculated by taking an 'n' period moving average of the difference between the open and closing prices.. Web Search 'Qstick Indicator' for more details."
                    .UniqueGUID = "9EBD5CA1-8125-42C1-B925-C229D82EF767"
                    .Tag = ""
                    .UpdateURLFolder = "http://updates.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.UnderBar
                    .AddinType = AddinClassInfo.EnumAddinType.Technical_Transform_Series
                    .Released = New Date(2013, 12, 12)
                    .Version = "1.0"

                End With
            End If
            Return _Info
        End Get
    End Property


    ''' <summary>
    ''' Delegates to the shared function, so the result depends only on the input and not on
    ''' instance state.
    ''' </summary>
    Public Function GetData(e As QstickIndicatorInput) As TechnicalOutput
        Return GetDataShared(e)
    End Function

    Friend Shared Function GetDataShared(e As QstickIndicatorInput) As TechnicalOutput

        Dim Hdc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        Dim Output As New TechnicalOutput
        ' When data is not ready, the output gets an error and no series, unlike the too-few-bars
        ' case.
        If Hdc.IsDataReady Then

            ' With no more bars than Period, the output is empty and carries no error.
            If Hdc.Data.Count > e.Period Then
                Dim PriceList As New List(Of Double)
                ' The moving average call below writes Out_BeginIndex, Out_ValuesLength and
                ' Out_ReturnValues onto iIndicator, which is taken from e.Copy rather than e
                ' itself.
                Dim iIndicator As QstickIndicatorInput = e.Copy
                Dim hp As HistoricalDataPoint
                ' PriceList gets one entry per bar in Hdc.Data order, so a moving average index
                ' maps straight back to a bar index.
                For n = 0 To Hdc.Data.Count - 1
                    hp = Hdc.Data(n)
                    ' Example: open 100, close 102 adds 2. Down bars add negative values.
                    PriceList.Add(hp.Close - hp.Open)
                Next
                ' A TA-Lib return code other than Success yields an empty output with no error
                ' message.
                If (DataHelper.GetMovingAverageListData(iIndicator, iIndicator.Period, iIndicator.Moving_Average_Type, PriceList) <> TicTacTec.TA.Library.Core.RetCode.Success) Then
                    iIndicator = Nothing
                    Return Output
                End If

                ' Example: 20 bars with a 12-period SMA give a begin index of 11 and 9 values, so
                ' bars 0 to 10 get no Qstick value.
                Dim qstick As New TechnicalDataChain("Line")
                ' Values start at bar Out_BeginIndex. TA-Lib gives no average for the first bars,
                ' before a full window exists.
                DataHelper.LoadTechnicalData(qstick, Hdc, iIndicator.Out_BeginIndex, iIndicator.Out_ValuesLength, iIndicator.Out_ReturnValues, 0D, e.Interval)
                iIndicator = Nothing


                ' The line uses the pen from the caller's input, DarkOrange width 1 by default.
                qstick.Pen = e.Period_Color

                ' Output carries at most this one chain.
                Output.Data.Add(qstick)

            End If

        Else
            Output.Errors.Add("Data not ready!")
        End If
        Hdc = Nothing

        Return Output
    End Function

End Class
