' Part of the DynamicDataDisplay stand-in (not served): makes a text label for each tick.
Namespace Charts.Axes
    Public MustInherit Class LabelProvider(Of T)
        Protected Overridable Function GetStringCore(tickInfo As LabelTickInfo(Of T)) As String
            Return tickInfo.Tick.ToString()
        End Function

        Public Overridable Function CreateLabels(ticksInfo As ITicksInfo(Of T)) As UIElement()
            Return ticksInfo.Ticks.Select(Function(tick, i) DirectCast(New TextBlock With {.Text = GetStringCore(New LabelTickInfo(Of T) With {.Tick = tick, .Index = i})}, UIElement)).ToArray()
        End Function
    End Class
End Namespace
