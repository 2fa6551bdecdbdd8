Namespace Abstracts

    <Serializable()> Public Class BaseMonitoring
        Inherits BaseAbstract

        Public Enum EnumRecordStyle
            EMRegular
            ERRORRECORD
            DTLE_Circumstance
            PopUp
            DontCare
        End Enum

    End Class

End Namespace
