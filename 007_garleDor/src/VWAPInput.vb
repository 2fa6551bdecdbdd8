Imports System.Windows.Media

''' <summary>
''' Holds the VWAP settings: a goldenrod pen two units wide, with the flag color hidden from the
''' form.
''' </summary>
Public NotInheritable Class VWAPInput
    Inherits LocalTechnicalBase

    <ComponentModel.DataAnnotations.Display(Order:=1000)>
    Public Overloads Property Period_Color As Pen = New Pen(New SolidColorBrush(Colors.Goldenrod), 2)
    <Attributes.HideFormMember> Public Overloads Property Flag_Color As Color

End Class
