' Stand-in for DynamicDataDisplay's ExtendedPropertyChangedEventArgs (not served).
Imports System.ComponentModel

Public Class ExtendedPropertyChangedEventArgs
    Inherits PropertyChangedEventArgs

    Public ReadOnly Property OldValue As Object
    Public ReadOnly Property NewValue As Object

    Public Sub New(propertyName As String, oldValue As Object, newValue As Object)
        MyBase.New(propertyName)
        Me.OldValue = oldValue
        Me.NewValue = newValue
    End Sub
End Class
