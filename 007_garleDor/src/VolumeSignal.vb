' Produces signals by comparing each bar's volume with an average of the volumes of all bars
' before it. GetData needs at least two bars and otherwise returns a not-ready error. Bars that
' match are passed to Process.
Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class VolumeSignal
    Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim o As New Addin.AddinClassInfo
            o.Title = "[i] Volume Signal"
            o.Description = "Signals buy or sell based on volume related criteria."
            o.UniqueGUID = "AE091149-7139-44DE-BBF0-01EEE363BF70"
            o.AddinType = Addin.AddinClassInfo.EnumAddinType.SignalOrCriteria
            o.Released = New Date(2015, 10, 3)
            o.QuickInfoURL = "http://www.vendor.example/datawarehouse/help/manual/05_working_with_garledor/_strategies/strategy_reference/signals/20_Volume_Signal.htm"
            Return o
        End Get
    End Property

    Public Function GetData(ByVal e As VolumeSignalInput) As Addin.SignalOutput
        Dim retVal As New Addin.SignalOutput
        If e.IsValid = False Then
            retVal.Errors.Clear()
            retVal.Errors.Add(e.Errors)
            If retVal.Errors.HasErrors = False Then retVal.Errors.Add("Check input")
            Return retVal
        End If
        Dim h = e.garleDor.Data.OHLC(e)

        Dim cnt As Integer = h.Data.Count

        If cnt > 1 Then
            For i As Integer = 0 To cnt - 2
                Dim idx = i + 1
                ' Take(idx) covers bars 0 to idx - 1, so the averaging window grows with each bar.
                ' Example: volumes 100, 200 and 600 with a method that gives 150 for the first
                ' two. With Factor 2, the third bar's 600 is tested against 300 using Level.
                Dim prev = DataHelper.CalcAverage(h.Data.Take(idx).Select(Function(o) o.Volume).ToList, e.Calculation_Method)
                Dim current = h.Data.ElementAtOrDefault(idx)
                If DataHelper.IsABoveOrBelow(e.Level, prev * e.Factor, current.Volume) Then
                    retVal.Data.Add(New Addin.SignalOutputItem(current, e.Signals))
                End If
            Next
            Process(retVal, e)
        Else
            retVal.Errors.Add("Data not ready!")
        End If

        Return retVal
    End Function

End Class
