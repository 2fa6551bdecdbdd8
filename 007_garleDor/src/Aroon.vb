' Computes the two Aroon series from high and low prices and plots them as two lines, each with
' its own pen. The single Period_Color is hidden from binding. The loader sizes both output
' buffers to the chain and passes Period with the high and low arrays. After GetIndicatorData
' succeeds, it loads the Down series into the first chain and the Up series into the second.
Imports System.ComponentModel
<Serializable()>
Public NotInheritable Class GenericIndicatorInputAroon
        Inherits GenericTechincalInput

    Public Out_AroonUP As Double()
    Public Out_AroonDown As Double()

    Public Sub New()
        MyBase.New
    End Sub

    <Bindable(False)>
    Public Overrides Property Period_Color As Windows.Media.Pen

    Public Property Aroon_UP_Color As Windows.Media.Pen = MyBase.GetDefaultPen
    Public Property Aroon_Down_Color As Windows.Media.Pen = MyBase.GetDefaultPen

    ''' <summary>
    ''' The base is disposed first, and then the two output buffers are released.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        Out_AroonUP = Nothing
        Out_AroonDown = Nothing
    End Sub

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()


        Return Not Errors.HasErrors
    End Function

End Class
<Serializable()>
Public NotInheritable Class GenericIndicatorLoaderAroon
    Inherits GenericTechnicalLoader

    Sub New()
        MyBase.New
        AddinBaseName = "Aroon"
    End Sub


    Friend Overrides Function GetParameterArray(e As GenericTechincalInput) As Object
        ' Down is placed before Up to match TA-Lib's argument order. Close and volume are not
        ' passed. The typed overload below builds the same array.
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.Period, e.Out_BeginIndex, e.Out_ValuesLength, DirectCast(e, GenericIndicatorInputAroon).Out_AroonDown, DirectCast(e, GenericIndicatorInputAroon).Out_AroonUP}
    End Function
    Friend Overloads Function GetParameterArray(e As GenericIndicatorInputAroon) As Object
        Return New Object() {e.In_StartIndex, e.In_EndIndex, e.In_HighValues, e.In_LowValues, e.Period, e.Out_BeginIndex, e.Out_ValuesLength, e.Out_AroonDown, e.Out_AroonUP}
    End Function


    Public Function GetData(e As GenericIndicatorInputAroon) As Addin.TechnicalOutput
        Dim h = e.garleDor.Data.OHLC(e)
        Dim t As New Addin.TechnicalOutput


        If h.IsDataReady Then
            e.In_LowValues = h.LowValues
            e.In_HighValues = h.HighValues


            ' Both buffers are sized from the high series, so each holds one value per bar.
            ReDim e.Out_AroonUP(e.In_HighValues.Count - 1)         ' Output Value
            ReDim e.Out_AroonDown(e.In_HighValues.Count - 1)         ' Output Value
            e.In_EndIndex = h.Data.Count - 1

            Dim rc = GetIndicatorData(e)

            ' Zero is TA-Lib's success code. Any other code is added to Errors as text.
            If rc = 0 Then
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                'Down
                DataHelper.LoadTechnicalData(t.Data(0), h, e.OutputData(5), e.OutputData(6), e.Out_AroonDown, e.Offset, e.Interval)
                t.Data(0).Pen = e.Aroon_Down_Color

                'UP
                t.Data.Add(New Addin.TechnicalDataChain(AddinInfo.Title))
                ' Both lines share the begin index and count at positions 5 and 6 of the result
                ' array, so they start at the same bar.
                DataHelper.LoadTechnicalData(t.Data(1), h, e.OutputData(5), e.OutputData(6), e.Out_AroonUP, e.Offset, e.Interval)
                t.Data(1).Pen = e.Aroon_UP_Color
            Else
                t.Errors.Add(rc.ToString)
            End If
        Else
            t.Errors.Add("Data not ready!")
        End If

        Return t
    End Function

End Class
