' Supplies volume axis labels; both overrides pass straight through to ToStringLabelProvider, so
' ticks are shown exactly as that base class formats them.
Imports System.Windows
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Charts.Axes

Public NotInheritable Class GSVolumeLabelProvider
    Inherits ToStringLabelProvider

    Public Sub New()

    End Sub


    Protected Overrides Function GetStringCore(ByVal tickInfo As Microsoft.Research.DynamicDataDisplay.Charts.Axes.LabelTickInfo(Of Double)) As String
        Return MyBase.GetStringCore(tickInfo)
    End Function


    Public Overrides Function CreateLabels(ByVal ticksInfo As Microsoft.Research.DynamicDataDisplay.Charts.ITicksInfo(Of Double)) As System.Windows.UIElement()

        Return MyBase.CreateLabels(ticksInfo)
    End Function
End Class
