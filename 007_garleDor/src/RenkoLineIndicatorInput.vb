' Holds the settings for a Renko line: a black pen of width 1 by default shown at display order
' 1000, a flag color hidden from the form, and an internal directional-data switch that starts
' off.
Imports garleDor.Data
Imports garleDor.Addin
Imports System.Windows.Media
Imports System.ComponentModel.DataAnnotations

Public NotInheritable Class RenkoLineIndicatorInput : Inherits RenkoBaseInput
    Sub New()


        Me.Period_Color = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black), 1)
    End Sub


    <Display(Order:=1000)>
        Public Overloads Property Period_Color As Pen


    <Attributes.HideFormMemberAttribute()>
        Public Property Flag_Color As Color

    Friend IncludeRenkoDirectionalData As Boolean = False
End Class
