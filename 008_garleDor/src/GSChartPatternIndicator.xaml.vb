Imports System.Windows.Media

Public NotInheritable Class GSChartPatternIndicator

    Friend FlagColor As Color

    Public Sub New(FlagColor As Color, Title As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        pt1.Fill = New SolidColorBrush(FlagColor)
        pt2.Fill = New SolidColorBrush(FlagColor)
        pt3.Fill = New SolidColorBrush(FlagColor)

        Label1.Content = Title

        ' Frozen only after all three fills are set; they are read-only afterwards.
        pt1.Fill.Freeze()
        pt3.Fill.Freeze()
        pt2.Fill.Freeze()
    End Sub

End Class
