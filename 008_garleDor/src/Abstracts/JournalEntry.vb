Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts
''' <summary>
''' Serializable journal entry, built on Plan, that records a trade's profit, time and win/loss
''' outcome. Setting Profit stores it, raises a change notice through NotifyChange, then derives
''' Result from its sign, so both stay in step whenever Profit is set through its property. Some
''' properties are hidden from generated fields and marked not bindable, which keeps them out of
''' auto-built editors.
''' </summary>
<Serializable> _
Public NotInheritable Class JournalEntry
    Inherits Plan

    Public Sub New()
        ' Title is inherited from Plan, and each new entry starts with this placeholder.
        Title = "My New Journal Entry"
    End Sub

    Public Enum EnumTopics
        noneSet = 0
        Result = 1
    End Enum

    Public Enum EnumTradeResult
        None = 0
        Win = 1
        Loss = 2
    End Enum

    <Bindable(False)> _
    <Display(AutoGenerateField:=False)> _
    Public Property LastTopic As EnumTopics = EnumTopics.noneSet
    <Bindable(False)> _
    <Display(AutoGenerateField:=False)> _
    Public Property Discipline As Boolean
    Private _Result As EnumTradeResult = EnumTradeResult.None
    Public Property Result As EnumTradeResult
        Get
            Return _Result
        End Get
        Set(ByVal Value As EnumTradeResult)
            ' Result can also be set directly, and that value holds until Profit is next set.
            _Result = Value
            NotifyChange("Result")
        End Set
    End Property
    ''' <summary>
    ''' Now is read as the instance is constructed, so Traded defaults to the entry's creation time.
    ''' </summary>
    Private _Traded As DateTime = Now
    Public Property Traded As DateTime
        Get
            Return _Traded
        End Get
        Set(ByVal Value As DateTime)
            _Traded = Value
            NotifyChange("Traded")
        End Set
    End Property

    ''' <summary>
    ''' Result follows the sign of Profit: 12.5 gives Win, -3 gives Loss and 0 gives None. NaN
    ''' matches no case, so Result keeps its previous value.
    ''' </summary>
    Private Sub UpdateResultObject()
        Select Case True
            Case _Profit = 0
                Result = EnumTradeResult.None
            Case _Profit > 0
                Result = EnumTradeResult.Win
            Case _Profit < 0
                Result = EnumTradeResult.Loss
        End Select
    End Sub

    Private _Profit As Single
    Public Property Profit As Single
        Get
            Return _Profit
        End Get
        Set(ByVal value As Single)
            ' Profit is notified before Result is recalculated, and the Result setter raises its
            ' own notice.
            _Profit = value
            NotifyChange("Profit")
            UpdateResultObject()
        End Set
    End Property

    <Bindable(False)> _
    <Display(AutoGenerateField:=False)> _
    Public Shadows Property Notes As String = ""


End Class
End Namespace
