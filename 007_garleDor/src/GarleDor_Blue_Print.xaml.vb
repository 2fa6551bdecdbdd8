Imports System.Windows.Controls.Primitives


Imports garleDor.ION_DataProvider

Imports System.Windows.Markup
Partial Public NotInheritable Class garleDor_Blue_Print

End Class
