''' <summary>
''' Code-behind for the Logo XAML markup; it declares no members of its own.
''' </summary>
Public Class Logo

End Class
