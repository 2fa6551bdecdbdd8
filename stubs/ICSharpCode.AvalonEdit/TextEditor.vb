' Stand-in for AvalonEdit's TextEditor (not served): a multi-line code text box. It keeps the
' syntax highlighting it is given but draws the text in one colour.
Imports System.Windows.Markup
Imports ICSharpCode.AvalonEdit.Highlighting

<Assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")>

Public Class TextEditor
    Inherits TextBox

    Public Sub New()
        AcceptsReturn = True
        AcceptsTab = True
        TextWrapping = TextWrapping.NoWrap
        HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        FontFamily = New Media.FontFamily("Consolas, Courier New")
    End Sub

    Public Property SyntaxHighlighting As IHighlightingDefinition
End Class
