Namespace Abstracts

    <Serializable()> Public Class SentimentEvent
        Inherits BaseAbstract

        Public Enum EnumDateView
            Day
            Month
            Today
            Week
            Year
        End Enum

    End Class

End Namespace
