' Holds serializable display settings such as gray variants, tan, stroke, main and text colors,
' padding, logo and company name, each with a default applied on construction.
Namespace Abstracts
<Serializable> _
Public NotInheritable Class Branding
    Inherits BaseAbstract

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The first FromArgb argument is alpha, so these three share one mid-gray: &amp;H28 is
    ''' faintest, &amp;H5A stronger, &amp;HFF opaque.
    ''' </summary>
    Property ColorGrayHighLight As Windows.Media.Color = Windows.Media.Color.FromArgb(&H5A, &H80, &H80, &H80)
    Property ColorGrayClear As Windows.Media.Color = Windows.Media.Color.FromArgb(&H28, &H80, &H80, &H80)
    Property ColorGray As Windows.Media.Color = Windows.Media.Color.FromArgb(&HFF, &H80, &H80, &H80)
    Property ColorTan As Windows.Media.Color = Windows.Media.Color.FromArgb(&HFF, &HF0, &HEF, &HE2) 'garleDor icon tan
    Property SectionPadding As Integer = 5


    ''' <summary>
    ''' White at low alpha, giving a faint light outline.
    ''' </summary>
    Property StrokeColor As Windows.Media.Color = Windows.Media.Color.FromArgb(&H23, &HFF, &HFF, &HFF)
    Property StrokeWidth As Integer = 2
    Property ColorMain As Windows.Media.Color = Windows.Media.Colors.Blue  'Main Color
    Property ColorText As Windows.Media.Color = Windows.Media.Colors.White

    Property Logo As String
    Property CompanyName As String = "My Company"

End Class
End Namespace
