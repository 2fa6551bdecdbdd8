' Creates date labels for a DynamicDataDisplay time axis. An extra overload for double-valued
' ticks rewrites each label: the base label's text is read as a number, used as DateTime ticks,
' and shown as a clock time or a calendar date. ChartTimeSpan picks the format, so it needs to be
' set before labels are created.
Imports System.Windows
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Charts.Axes
Imports System.Linq

Public NotInheritable Class GSTickToDateProvider
    Inherits DateTimeLabelProvider

    Public Property ChartTimeSpan As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    Private Function GetPattern() As String

        ' Seconds, Minutes and Hours use a 12-hour clock without AM/PM, so 14:05 shows as "2:05";
        ' every other span shows month/day/year.
        Select Case ChartTimeSpan
            Case Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Seconds, Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Minutes, Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Hours
                Return "h:mm"
            Case Else
                Return "M/d/yyyy"
        End Select
    End Function

    Protected Overrides Function GetStringCore(ByVal tickInfo As Microsoft.Research.DynamicDataDisplay.Charts.Axes.LabelTickInfo(Of Date)) As String
        Return MyBase.GetStringCore(tickInfo)
    End Function


    Public Overrides Function CreateLabels(ByVal ticksInfo As Microsoft.Research.DynamicDataDisplay.Charts.ITicksInfo(Of Date)) As System.Windows.UIElement()

        Return MyBase.CreateLabels(ticksInfo)
    End Function

    Public Overloads Function CreateLabels(ByVal ticksInfo As Microsoft.Research.DynamicDataDisplay.Charts.ITicksInfo(Of Double)) As System.Windows.UIElement()
        Dim labels = MyBase.CreateLabels(CType(ticksInfo, Object))

        Dim p = GetPattern()

        Dim count = ticksInfo.Ticks.Count - 1


        For Each z In labels
            ' Labels that are not TextBlocks are returned unchanged.
            If TypeOf (z) Is Controls.TextBlock Then
                ' The label text has to parse as a number; CLng rounds it to whole ticks
                ' (100-nanosecond units) before it is turned into a Date.
                Dim dt As Date = New Date(CLng(CDbl(CType(z, Controls.TextBlock).Text)))
                CType(z, Controls.TextBlock).Text = dt.ToString(p)
            End If
        Next

        Return labels

    End Function

End Class
