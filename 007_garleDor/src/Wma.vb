' Produces a moving-average style line through the TA library, or through VWAP when the method
' name is "VWAP". GenericIndicatorInputWma adds the price series to average and a vertical offset.
' GenericIndicatorLoaderWma routes every entry point to the three-argument GetData, and only the
' method name differs: the add-in tag for GetData and GetDataDirect, or the MovingAverageList name
' for GetMovingAverageLine. The result holds one chain drawn with the input's pen, or errors.
Imports garleDor.Abstracts
Imports garleDor.Data
Imports TicTacTec.TA.Library
Imports garleDor.Addin

<Serializable()>
Public Class GenericIndicatorInputWma
    Inherits GenericTechincalInput

    Public Sub New()
        MyBase.New()
        Price_Type = HistoricalDataPointChain.EmumValueType.Close
    End Sub

    Private _Price_Type As HistoricalDataPointChain.EmumValueType
    Public Property Price_Type() As HistoricalDataPointChain.EmumValueType
        Get
            Return _Price_Type
        End Get
        Set(ByVal value As HistoricalDataPointChain.EmumValueType)
            _Price_Type = value
        End Set
    End Property


    ''' <summary>
    ''' Appends the price series name, with underscores as spaces, to the base subtitle, e.g. Close
    ''' adds " Close".
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.SubTitle & " " & Price_Type.ToString().Replace("_", " ")
        End Get
    End Property

    Private _Vertical_Offset As Decimal
    <System.ComponentModel.DataAnnotations.Display(
   Description:="Amount to vertically offset data values vertically in money units.")>
    Public Property Vertical_Offset() As Decimal
        Get
            Return _Vertical_Offset
        End Get
        Set(ByVal value As Decimal)
            _Vertical_Offset = value
        End Set
    End Property

End Class

<Serializable()>
Public Class GenericIndicatorLoaderWma
    Inherits GenericTechnicalLoader

    Public Sub New()
        AddinBaseName = "Wma"
    End Sub

    ''' <summary>
    ''' The order matters: GetData reads OutputData(4) and OutputData(5), which match Out_BeginIndex
    ''' and Out_ValuesLength here.
    ''' </summary>
    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_CloseValues, e.Period,
                             e.Out_BeginIndex, e.Out_ValuesLength, e.Out_ReturnValues}
    End Function

    Public Function GetData(e As garleDor.GenericIndicatorInputWma) As garleDor.Addin.TechnicalOutput
        Return Me.GetData(e, e.garleDor.Data.OHLC(e), AddinInfo.Tag)
    End Function

    ''' <summary>
    ''' Event use input other than actual price
    ''' </summary>
    Public Shared Function GetMovingAverageLine(e As LocalSignalInputBase, h As HistoricalDataPointChain,
                                           m As DataHelper.MovingAverageList) As garleDor.Addin.TechnicalOutput
        ' A fresh loader and input are built on each call and filled from e with CopyFrom and
        ' ConnectFrom; unlike the overload below, this one also copies DataSourceContext.
        Dim S As New GenericIndicatorLoaderWma
        Dim W As New GenericIndicatorInputWma
        W.CopyFrom(e)
        W.ConnectFrom(e)
        W.DataSourceContext.CopyFrom(e.DataSourceContext)
        Return S.GetData(W, h, m.ToString)
    End Function

    Public Shared Function GetMovingAverageLine(e As LocalTechnicalBaseWithInputOutPuts, h As HistoricalDataPointChain,
                                                m As DataHelper.MovingAverageList) As garleDor.Addin.TechnicalOutput
        Dim S As New GenericIndicatorLoaderWma
        Dim W As New GenericIndicatorInputWma
        W.CopyFrom(e)
        W.ConnectFrom(e)
        Return S.GetData(W, h, m.ToString)
    End Function


    Public Function GetDataDirect(e As GenericIndicatorInputWma, h As HistoricalDataPointChain) As garleDor.Addin.TechnicalOutput
        Return Me.GetData(e, h, AddinInfo.Tag)
    End Function

    Public Function GetData(e As garleDor.GenericIndicatorInputWma,
                            h As HistoricalDataPointChain, MethodName As String) As garleDor.Addin.TechnicalOutput
        Dim Result As New garleDor.Addin.TechnicalOutput
        If h.IsDataReady Then
            ' Whatever series Price_Type selects goes into In_CloseValues, the slot the parameter
            ' array passes to the library.
            e.In_CloseValues = h.GetPriceValues(e.Price_Type)
            e.Out_ReturnValues = New Double(e.In_CloseValues.Count - 1) {}
            e.In_EndIndex = h.Data.Count - 1
            Dim RetCode As TicTacTec.TA.Library.Core.RetCode
            Select Case MethodName
                Case "VWAP"
                    ' NotSupported acts as a marker here: the second Select then does nothing, so
                    ' the VWAP result, which replaces the empty one, is returned as it is.
                    RetCode = TicTacTec.TA.Library.Core.RetCode.NotSupported
                    Dim VInput As New VWAPInput
                    VInput.CopyFrom(e)
                    VInput.ConnectFrom(e)
                    Result = VWAP.GetDataShared(VInput)
                    Result.Data(0).Pen = e.Period_Color
                Case Else
                    RetCode = Me.GetIndicatorData(e, MethodName)
            End Select

            Select Case RetCode
                Case TicTacTec.TA.Library.Core.RetCode.NotSupported
                Case TicTacTec.TA.Library.Core.RetCode.Success
                    Result.Data.Add(New garleDor.Addin.TechnicalDataChain(AddinInfo.Title))
                    ' Offset, Interval and Vertical_Offset are passed to LoadTechnicalData along
                    ' with the output start and length.
                    DataHelper.LoadTechnicalData(Result.Data(0), h, e.OutputData(4), e.OutputData(5), e.Out_ReturnValues,
                    e.Offset, e.Interval, e.Vertical_Offset)
                    Result.Data(0).Pen = e.Period_Color
                Case Else
                    Result.Errors.Add(RetCode.ToString)
            End Select
        Else
            Result.Errors.Add("Data not ready!")
        End If
        Return Result
    End Function


End Class
