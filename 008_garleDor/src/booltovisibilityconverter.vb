' Closes BoolToValueConverterBase over Visibility and adds nothing of its own, so all
' Boolean-to-Visibility mapping comes from the base.
Imports System.Windows

Public NotInheritable Class BoolToVisibilityConverter : Inherits BoolToValueConverterBase(Of Visibility)

End Class
