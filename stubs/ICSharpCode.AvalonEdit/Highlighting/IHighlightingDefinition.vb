' Stand-in for AvalonEdit's IHighlightingDefinition (not served): a named syntax definition.
Namespace Highlighting
    Public Interface IHighlightingDefinition
        ReadOnly Property Name As String
    End Interface
End Namespace
