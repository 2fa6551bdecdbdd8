' Holds the sentiment view settings. The date view, graph-sync flag and pivot date each notify
' bindings and raise their own event with the new value whenever they are set. The remaining
' display flags are plain properties. The shared helpers map between an x coordinate and a date,
' where LineSpacing units equal one grid line spanning a number of hours taken from the date view.
Imports System.ComponentModel

Public NotInheritable Class SentimentConfiguration
    Inherits Abstracts.BaseAbstract

    Private _DateView As Abstracts.SentimentEvent.EnumDateView = Abstracts.SentimentEvent.EnumDateView.Today
    Public Event OnDateViewChange(e As Abstracts.SentimentEvent.EnumDateView)
    <Bindable(True)>
    Public Property DateView As Abstracts.SentimentEvent.EnumDateView
        Get
            Return Me._DateView
        End Get
        Set(value As Abstracts.SentimentEvent.EnumDateView)
            Me._DateView = value
            NotifyChange("DateView")
            ' The event fires on every assignment, even when the value is unchanged.
            RaiseEvent OnDateViewChange(value)
        End Set
    End Property
    Public Event OnSyncGraphViewChange(e As Boolean)

    Public Sub New()
    End Sub
    Private _SyncGraphView As Boolean
    <Bindable(True)>
    Public Property SyncGraphView As Boolean
        Get
            Return _SyncGraphView
        End Get
        Set(value As Boolean)
            _SyncGraphView = value
            NotifyChange("SyncGraphView")
            RaiseEvent OnSyncGraphViewChange(value)
        End Set
    End Property
    Public Event OnPivotDateChange(e As Date)

    ''' <summary>
    ''' The default is the moment the instance is created.
    ''' </summary>
    Private _PivotDate As Date = Date.Now

    <Bindable(True)>
    Public Property PivotDate As Date
        Get
            Return Me._PivotDate
        End Get
        Set(value As Date)
            If value < DateTime.MinValue Then Exit Property
            If value > Date.MaxValue Then Exit Property
            Me._PivotDate = value
            NotifyChange("PivotDate")
            RaiseEvent OnPivotDateChange(value)
        End Set
    End Property
    Public Property DrawCrossHairs As Boolean
    Public Property ViewExpanded As Boolean = True
    Public Property ShowStartingDates As Boolean = True
    Public Property ShowDecayDates As Boolean = True
    Public Property ShowStartingDatesMA As Boolean = False
    Public Property ShowDecayDatesMA As Boolean = False

    Friend Shared Function GetLineSpacingInHours(v As Abstracts.SentimentEvent.EnumDateView) As Double
        ' The enum's numeric value is used as hours, and any member whose value is below 1 maps to
        ' 1 hour.
        Return Math.Max(1, v)
    End Function

    Friend Shared Function ConvertCoordToDate(ViewStartingDate As Date, X As Double, LineSpacing As Integer, v As Abstracts.SentimentEvent.EnumDateView) As Date
        ' For example, X 50 with LineSpacing 20 and 1 hour per line gives 2.5 lines, which is 2.5
        ' hours after ViewStartingDate.
        Return ViewStartingDate.AddHours((X / LineSpacing) * GetLineSpacingInHours(v))
    End Function


    Friend Shared Function ConvertDateToXCorrd(ViewStartingDate As Date, e As Date, LineSpacing As Integer, v As Abstracts.SentimentEvent.EnumDateView) As Double
        Dim LineSpacingInHours = GetLineSpacingInHours(v)

        Dim Now = Date.Now
        ' The span of one line's hours is measured in ticks. The result is the inverse of
        ' ConvertCoordToDate: an event 3 hours after the start, with 1 hour per line and
        ' LineSpacing 20, gives x 60, and events before the start give a negative x.
        Dim testSpan = Now.AddHours(LineSpacingInHours) - Now
        Dim testSpan2 = e - ViewStartingDate
        Dim result = ((testSpan2.Ticks * LineSpacing) / testSpan.Ticks)
        Return result
    End Function

End Class
