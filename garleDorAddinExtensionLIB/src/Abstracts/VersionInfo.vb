Namespace Abstracts
    ''' <summary>
    ''' A release of the program: its version, engine version, whether the update is forced (and
    ''' from which version), its description and the minimum version it needs. One type for the
    ''' updater (003) and the trading desk (008), which writes it to garleDorVersion_WPF.XML.
    ''' </summary>
    <Serializable()>
    Public Class VersionInfo
        Inherits BaseAbstract
        Public Property Version As String
        Public Property EngineVersion As String
        Public Property ForceUpdate As Boolean
        Public Property ForceVersion As String
        Public Property Description As String
        Public Property MinimumSLVersion As String
    End Class

End Namespace
