Namespace Abstracts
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
