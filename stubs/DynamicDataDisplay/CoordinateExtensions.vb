' Stand-in for DynamicDataDisplay's point conversion extensions (not served).
Imports System.Runtime.CompilerServices

Public Module CoordinateExtensions
    <Extension>
    Public Function DataToScreen(p As Point, transform As CoordinateTransform) As Point
        Return transform.DataToScreen(p)
    End Function

    <Extension>
    Public Function ScreenToData(p As Point, transform As CoordinateTransform) As Point
        Return transform.ScreenToData(p)
    End Function
End Module
