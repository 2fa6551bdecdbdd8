Namespace Abstracts

    ''' <summary>A stored sentiment event, read from a row of the sentiment database; EnumDateView is the period the views group events by.</summary>
    <Serializable()> Public Class SentimentEvent
        Inherits BaseAbstract

        Public Enum EnumDateView
            Today
            Day
            Week
            Month
            Year
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(r As System.Data.DataRow)
            ReadFrom(r)
        End Sub

    End Class

End Namespace
