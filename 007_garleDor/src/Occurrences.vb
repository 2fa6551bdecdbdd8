' Emits a signal at each event time of a child strategy where the number of that child's events
' inside a trailing time window falls between a minimum and a maximum. OccurrencesInput holds the
' window size, offset, units, count limits and signal type. Its Validate accepts exactly one child
' of an all-children or at-least-one-child condition. Occurrences.GetData checks the input and any
' source errors, turns the sources into lists of dates with Filter, then slides the window over
' the first list.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class OccurrencesInput
    Inherits LocalDataMiningInputBase
    ''' <summary>
    ''' Defaults the emitted signal to Buy_Long_Open; the other settings keep their type defaults
    ''' until set.
    ''' </summary>
    Public Sub New()
        Signals = Addin.SignalOutputItem.EnumSignalType.Buy_Long_Open
    End Sub
    Private _Signals As garleDor.Addin.SignalOutputItem.EnumSignalType
    <Display(Description:="Specifies the type of signal to emit when metrics are met")>
    <FormSeparator("Signals")>
    Public Property Signals() As garleDor.Addin.SignalOutputItem.EnumSignalType
        Get
            Return _Signals
        End Get
        Set(ByVal value As garleDor.Addin.SignalOutputItem.EnumSignalType)
            _Signals = value
        End Set
    End Property

    '8.0.5.20919
    <FormSeparator("Occurrences")>
    <FormDisplayTrigger>
    Public Property Max_Occurrences As Integer

    <Display(Description:="Minimum number of times the event must occur to be true .")>
    Public Property Min_Occurrences As Integer

    <Display(Name:="Size", Description:="Indicates the size of the selection window in time, not bars.")>
    <FormSeparator("Window")>
    Public Property Window_Size() As Decimal
    <Display(Name:="Units")>
    Public Property Window_Units As garleDor.Abstracts.CommonShared.EnumTimeUnits

    <Display(Name:="Offset", Description:="Indicates the offset from the current time of the selection window in time, not bars.")>
    Public Property Window_Offset() As Decimal

    Public Overrides ReadOnly Property SubTitle() As String
        Get
            Return Me.GetAutoInputTitle()
        End Get
    End Property
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Requires exactly one child item: a count of zero or above one yields a single error, and a
    ''' single child is accepted only when its condition type is All_Children or At_Least_One_Child.
    ''' </summary>
    Public Overrides Function Validate(ByVal s As Abstracts.MarketCondition) As Abstracts.Errors
        Dim buffer As New Abstracts.Errors
        If s.Items.Count = 0 Then
            buffer.Add("Must have one child strategy.")
        ElseIf s.Items.Count > 1 Then
            buffer.Add("Can only have child strategy.")
        Else
            Select Case s.Items(0).ConditionType
                Case Abstracts.MarketCondition.EnumConditionTypes.All_Children,
                Abstracts.MarketCondition.EnumConditionTypes.At_Least_One_Child
                Case Else
                    buffer.Add(String.Format("This solution doesn't support '{0}' child types. Currently only supports child types of '{1}' and '{2}' If you feel it should, please contact garleDor with documented case scenario.",
                                        DataHelper.EnumToTitle(s.Items(0).ConditionType),
                                        DataHelper.EnumToTitle(Abstracts.MarketCondition.EnumConditionTypes.At_Least_One_Child),
                                        DataHelper.EnumToTitle(Abstracts.MarketCondition.EnumConditionTypes.All_Children)))
            End Select
        End If
        Return buffer
    End Function
End Class
<Serializable>
Public NotInheritable Class Occurrences
    Inherits LocalDataMinerBase
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim buffer As New Addin.AddinClassInfo
            '7.0.0.20331
            With buffer
                .Title = "[i] Occurrences"
                .Description = "Signals based on the occurrence of child signal events."
                .UniqueGUID = "865226AE-5498-445E-851F-A7C9EBB322E6"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.DataMiners
                .Released = New Date(2016, 12, 15)
            End With
            Return buffer
        End Get
    End Property
    Public Function GetData(e As OccurrencesInput) As Addin.DataMinerOutput
        Dim buffer As New Addin.DataMinerOutput
        If Not e.IsValid Then
            buffer.Errors.Add(e.Errors)
            If Not buffer.Errors.HasErrors Then
                buffer.Errors.Add("Check input")
            End If
            Return buffer
        End If
        ' This check runs before the empty test, so a source with errors is reported even if the
        ' others are fine; only the first erroring source's errors are copied alongside the
        ' summary message.
        If e.DataSource IsNot Nothing AndAlso e.DataSource.Any(Function(d) d.ConditionStatus.HasErrors) Then
            buffer.Errors.Add("At least on strategy has an error.")
            buffer.Errors.Add(e.DataSource.FirstOrDefault(Function(d) d.ConditionStatus.HasErrors).ConditionStatus.Errors)
            Return buffer
        End If
        If e.DataSource Is Nothing OrElse Not e.DataSource.Any Then
            buffer.Errors.Add("Data not ready!")
            Return buffer
        End If
        ' Filter drops sources that are neither signal nor candlestick pattern outputs, so a
        ' non-empty DataSource can still give an empty list here.
        Dim filteredData = Filter(e)
        If Not filteredData.Any Then
            buffer.Errors.Add("No Data to examine")
            Return buffer
        End If
        ' Only the first list from Filter is examined; dates from any further sources are ignored.
        Dim firstItem = filteredData.FirstOrDefault
        Dim matches As List(Of Date) = New List(Of Date)
        ' An offset reaching back past the whole span of the events leaves no event in any window.
        If Not firstItem.Any OrElse Abstracts.CommonShared.ToMinutes(e.Window_Units, e.Window_Offset) > (firstItem.Max - firstItem.Min).TotalMinutes Then
            buffer.Errors.Add("No Data to examine")
            Return buffer
        End If
        Dim filtered_min As Date
        Dim filtered_max As Date
        ' Convert.ToInt32 turns window size and offset into whole minutes, so fractions round to
        ' the nearest minute, with halves going to the even value.
        Dim div = New TimeSpan(0, Convert.ToInt32(Abstracts.CommonShared.ToMinutes(e.Window_Units, e.Window_Size)), 0)
        Dim offset = New TimeSpan(0, Convert.ToInt32(Abstracts.CommonShared.ToMinutes(e.Window_Units, e.Window_Offset)), 0)
        For i = 0 To firstItem.Count - 1
            ' Each event ends its own window, shifted back by the offset. With a 10-minute size, a
            ' 5-minute offset and an event at 10:30, the window runs 10:15 to 10:25 with both
            ' bounds included; with zero offset the event counts itself.
            filtered_min = firstItem(i).Subtract(div).Subtract(offset)
            filtered_max = filtered_min.Add(div)
            ' Counts every date of the first list that falls inside the window, not just earlier
            ' ones, and duplicate dates each count.
            matches = firstItem.Where(Function(d) d >= filtered_min AndAlso d <= filtered_max).ToList
            If DataHelper.MeetsMinimum(matches.Count, e.Min_Occurrences) _
                AndAlso DataHelper.MeetsMaximum(matches.Count, e.Max_Occurrences) Then

                ' Each qualifying event yields one output item at that event's date with the
                ' configured signal type.
                buffer.Data.Add(New Addin.DataMinerOutputItem(0, firstItem(i), e.Signals))
            End If
        Next
        Return buffer
    End Function
    ''' <summary>
    ''' Converts each mining source into a list of dates: signal outputs give each item's Date, and
    ''' candlestick pattern outputs give each pattern's EndPoint Date. Sources of other types add no
    ''' list, so list positions need not match source positions.
    ''' </summary>
    Public Shared Function Filter(e As Addin.DataMinerInput) As List(Of List(Of Date))
        '8.0.4.20913
        Dim buffer As New List(Of List(Of Date))
        For Each d In e.DataSource
            If TypeOf d.DataSource Is Addin.SignalOutput Then
                buffer.Add(CType(d.DataSource, Addin.SignalOutput).Data.Select(Function(p) p.Date).ToList)
            ElseIf TypeOf d.DataSource Is Addin.CandleStickPatternOutput Then
                buffer.Add(CType(d.DataSource, Addin.CandleStickPatternOutput).Data.Select(Function(p) p.EndPoint.Date).ToList)
            End If
        Next

        Return buffer
    End Function
End Class
