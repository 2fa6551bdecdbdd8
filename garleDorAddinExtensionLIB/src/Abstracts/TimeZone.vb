Namespace Abstracts

    ''' <summary>A clock's time zone: its name and its offset from UTC in hours.</summary>
    <Serializable()> Public Class TimeZone
        Inherits BaseAbstract

        Public Property Title As String
        Public Property Offset As Integer

        Public Sub New()
        End Sub

        Public Sub New(Title As String, Offset As Integer)
            Me.Title = Title
            Me.Offset = Offset
        End Sub

        ''' <summary>The current time in this zone.</summary>
        Public ReadOnly Property Time As DateTime
            Get
                Return DateTime.UtcNow.AddHours(Offset)
            End Get
        End Property

        ''' <summary>A local time as New York time.</summary>
        Public Shared Function GetTimeEst(d As DateTime) As DateTime
            For Each id In {"Eastern Standard Time", "America/New_York"}
                Try
                    Return TimeZoneInfo.ConvertTime(d, TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById(id))
                Catch
                End Try
            Next
            Return d.ToUniversalTime.AddHours(-5)
        End Function

    End Class

End Namespace
