' Holds one oscillator reading: its bar date, fast-minus-slow value, and histogram color relative
' to the previous reading, Neither by default.
Imports garleDor
Namespace Global.Definitions
Friend Class OscillatorPoint
    Public Enum EnumFlagColor
        Neither
        Red
        Green
    End Enum

    Public Sub New(ByVal d As Date, ByVal v As Decimal)
        Me.Date = d
        Me.Value = v
    End Sub
    Public Sub New()
    End Sub
    Public [Date] As DateTime
    Public Value As Decimal
    Public FlagColor As EnumFlagColor

End Class
End Namespace
