Imports garleDor
Imports Xunit

' The query 007's screener input sends.
Public Class AddinSignalMendsTests

    ' An ATR criterion (value 4, Over 1) filters on average true range, not on beta.
    <Fact>
    Public Sub TheAtrCriterionIsSentAsAverageTrueRange()
        Dim i As New FinScanInput With {.ATR = CType(4, FinScanInput.EnumATR)}
        Dim url = CStr(GetType(FinScanInput).GetMethod("GetURL", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(i, Nothing))
        Assert.EndsWith("&f=ta_averagetruerange_o1", url)
    End Sub

End Class
