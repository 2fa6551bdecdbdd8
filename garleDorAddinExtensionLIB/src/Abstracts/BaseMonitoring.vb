Namespace Abstracts

    ''' <summary>The base of what the monitor keeps (log events, benchmarks): a key, a title and when it was made.</summary>
    <Serializable()> Public Class BaseMonitoring
        Inherits BaseAbstract

        Public Enum EnumRecordStyle
            Comprehensive
            EMRegular
            ERRORRECORD
            DTLE_Circumstance
            PopUp
            DontCare
        End Enum

        Public Property UniqueKey As String
        Public Property Title As String
        Public Property Created As DateTime = Now

        ''' <summary>This record as a line of a system state report.</summary>
        Public Overridable Function GetSystemStateReportItem() As SystemStateReportItem
            Return New SystemStateReportItem(Title, Created)
        End Function

    End Class

End Namespace
