' Draws a form section divider and configures it from a FormSeparatorAttribute. When that
' attribute allows it, a click flips Expanded and raises OnToggle, so the owner can show or hide
' the section. Clicks do nothing until SetProperties has run, because Expandable starts False.
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Attributes

Public NotInheritable Class FormSeparator
    Inherits UserControl
    Public Expanded As Boolean
    Private Expandable As Boolean
    Public Event OnToggle(sender As FormSeparator, Expanded As Boolean)

    Public Property Row As Integer


    Public Sub SetProperties(f As FormSeparatorAttribute)
        Expandable = f.Expandable
        ' Every configuration starts expanded, whatever state came before.
        Expanded = True
        If f.Expandable Then
            Me.ExpandableControl.Visibility = Visibility.Visible
        Else
            Me.ExpandableControl.Visibility = Visibility.Collapsed
        End If

        ' In VB, = treats an empty string as equal to Nothing, so a blank title also hides the
        ' label.
        If f.Title = Nothing Then
            Me.Septitle.Visibility = Visibility.Collapsed
        Else
            Me.Septitle.Content = f.Title
            Me.Septitle.Visibility = Visibility.Visible
        End If

        If f.IsSpacerOnly Then
            ' Hidden rather than Collapsed, so a spacer-only separator still keeps its layout
            ' space.
            Me.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub ClickArea_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ClickArea.MouseDown
        If Expandable Then
            Expanded = Not Expanded
            If Expanded Then
                Me.ExpandableControl.Content = "-"
            Else
                Me.ExpandableControl.Content = "+"
            End If
            RaiseEvent OnToggle(Me, Expanded)
        End If
    End Sub
End Class
