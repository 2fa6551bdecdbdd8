' Stand-in for AvalonEdit's HighlightingManager (not served): the known syntax definitions and
' the file extensions they are for.
Namespace Highlighting
    Public Class HighlightingManager
        Public Shared ReadOnly Property Instance As New HighlightingManager

        Private ReadOnly _byExtension As New Dictionary(Of String, IHighlightingDefinition)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Only these five definitions are known here; AvalonEdit also ships others, such as CSS,
        ''' C++, Java and PHP, and maps more extensions to XML.
        ''' </summary>
        Private Sub New()
            Register("C#", ".cs")
            Register("VB", ".vb")
            Register("JavaScript", ".js")
            Register("XML", ".xml", ".xaml")
            Register("HTML", ".htm", ".html")
        End Sub

        Private Sub Register(name As String, ParamArray extensions As String())
            Dim definition As New HighlightingDefinition(name)
            For Each extension In extensions
                _byExtension(extension) = definition
            Next
        End Sub

        ''' <summary>Nothing when no definition is for that extension.</summary>
        Public Function GetDefinitionByExtension(extension As String) As IHighlightingDefinition
            Dim definition As IHighlightingDefinition = Nothing
            _byExtension.TryGetValue(extension, definition)
            Return definition
        End Function

        Private Class HighlightingDefinition
            Implements IHighlightingDefinition

            Public ReadOnly Property Name As String Implements IHighlightingDefinition.Name

            Public Sub New(name As String)
                Me.Name = name
            End Sub
        End Class
    End Class
End Namespace
