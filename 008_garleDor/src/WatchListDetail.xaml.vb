' Shows detail for a watch-list quote with a link whose address is built, each time the mouse
' enters it, from the configured link format and the quote's symbol.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop

#End Region

Partial Public NotInheritable Class WatchListDetail
    Inherits UserControl

#Region "Sub New"

    Public Sub New()
        Me.InitializeComponent()
        With HyperlinkButton1
            .Content = "Click here for more information."
            .Foreground = New Media.SolidColorBrush(Media.Colors.Purple)
        End With
    End Sub

#End Region
    Private Sub updateuri()
        ' Nothing happens unless DataContext is a Quote, and the previous link stays in place.
        Dim q As Abstracts.Quote = DataContext
        If q IsNot Nothing Then
            ' The configured link acts as a composite format string, with the symbol filling its
            ' placeholder.
            HyperlinkButton1.NavigateUri = New System.Uri(String.Format(A.MasterHolder.GetMaster.Applications.Config.General.Link, q.symbol))
        End If

    End Sub
    Private Sub HyperlinkButton1_MouseEnter(sender As Object, e As MouseEventArgs) Handles HyperlinkButton1.MouseEnter
        updateuri()
    End Sub
End Class
