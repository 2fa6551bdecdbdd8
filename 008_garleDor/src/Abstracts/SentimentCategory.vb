' Represents a named sentiment category with a pivot date, raising a change notification whenever
' Title or PivotDate is assigned. An instance either starts with the default title and the current
' time, or is filled from a DataRow through the base class's ReadFrom. Events for day and time
' steps, test setup and finish, reset and initialization are declared for subscribers. A private
' helper trims a pivot date to the start of a period chosen by a SentimentEvent view.
Imports garleDor.Model
Imports garleDor.Attributes
Imports System.ComponentModel.DataAnnotations
Imports System.Data
Imports System.Windows.Controls

Namespace Abstracts


    <Serializable()> <System.ComponentModel.Bindable(True)> Public NotInheritable Class SentimentCategory : Inherits BaseAbstract


        Public Event OnIncrementDay()
        Public Event OnIncrementTime()

        Public Event AfterInitializeTest()
        Public Event OnReset()
        Public Event AfterInitialize()


        Public Event AfterFinalizeTest()

        Private _Title As String = "My New Sentiment Category"
        Private _PivotDate As Date = Now
        Dim Range As New CalendarDateRange(Now, Now)

        Public Sub New()

        End Sub


        Public Sub New(r As DataRow)
            MyBase.ReadFrom(r)
        End Sub


        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
                Me.NotifyChange("Title")
            End Set
        End Property

        Public Property PivotDate() As DateTime
            Get
                Return _PivotDate
            End Get
            Set(value As DateTime)
                _PivotDate = value
                Me.NotifyChange("PivotDate")
            End Set
        End Property


        Public Overrides Function IsValid() As Boolean
            Errors.Clear()

            Return Not Me.Errors.HasErrors
        End Function


        Public Sub UpdateStatus()

            ' Raises a change notification named SentimentStatus without changing any stored
            ' value.
            Me.NotifyChange("SentimentStatus")



        End Sub


        Private Function GetPivotDate(pivot As Date, view As SentimentEvent.EnumDateView) As Date

            Select Case view

                Case SentimentEvent.EnumDateView.Today, SentimentEvent.EnumDateView.Day

                    ' Day views keep the hour and clear only minutes and seconds, so 14:37:52
                    ' becomes 14:00:00; fractions of a second remain.
                    pivot = pivot.AddMinutes(pivot.Minute * -1)
                    pivot = pivot.AddSeconds(pivot.Second * -1)

                Case SentimentEvent.EnumDateView.Week

                    ' Week also clears the hour, giving midnight of the same date rather than the
                    ' first day of the week.
                    pivot = pivot.AddHours(pivot.Hour * -1)
                    pivot = pivot.AddMinutes(pivot.Minute * -1)
                    pivot = pivot.AddSeconds(pivot.Second * -1)

                Case SentimentEvent.EnumDateView.Month
                    ' Month and Year build a new Date, which drops every time part.
                    pivot = New Date(pivot.Year, pivot.Month, 1)
                Case SentimentEvent.EnumDateView.Year
                    pivot = New Date(pivot.Year, 1, 1)
            End Select

            ' Any other view returns the pivot unchanged.
            Return pivot

        End Function

    End Class

End Namespace
