' Models a titled market opinion: a bullish, neutral or bearish status with a nested market
' condition and timestamps. Status, title and modified-time setters raise per-property change
' notifications, while a separate parameterless event is raised on demand. Save and Load extend
' the base XML persistence with the condition under a "Condition" key. IsValid merges the
' condition's errors into its own under a category label.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Linq

Namespace Abstracts
<Serializable> _
<Bindable(True)> _
Public NotInheritable Class Opinion
    Inherits BaseAbstract

    Public Event OnSettingChanged()

    ''' <summary>
    ''' Friend, so only code in this assembly can raise the settings event.
    ''' </summary>
    Friend Sub NotifySettingChanged()
        RaiseEvent OnSettingChanged()
    End Sub


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes the field directly, so no Title change notification fires.
    ''' </summary>
    Public Sub New(ByVal t As String)
        _Title = t
    End Sub

    ''' <summary>
    ''' Populates from XML through the overridable Load, including the condition.
    ''' </summary>
    Public Sub New(ByVal e As XElement)
        Load(e)
    End Sub

    Public Enum EnumOpinionStatus
        Bullish = 1
        Neutral = 2
        Bearish = 3
    End Enum

    Public Property Condition As New MarketCondition

    ''' <summary>
    ''' New opinions start Neutral.
    ''' </summary>
    Private _OpinionStatus As EnumOpinionStatus = EnumOpinionStatus.Neutral
    Public Property OpinionStatus As EnumOpinionStatus
        Get
            Return _OpinionStatus
        End Get
        Set(ByVal Value As EnumOpinionStatus)
            _OpinionStatus = Value
            NotifyChange("OpinionStatus")
        End Set
    End Property

    Private _Title As String
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
            NotifyChange("Title")
        End Set
    End Property

    Public Property Created As DateTime = Now

    Private _Modfied As DateTime = Now
    Public Property Modfied As DateTime
        Get
            Return _Modfied
        End Get
        Set(ByVal Value As DateTime)
            _Modfied = Value
            NotifyChange("Modfied")
        End Set
    End Property


    ''' <summary>
    ''' Maps status to a display color; any value outside the enum, such as 0, falls to black.
    ''' </summary>
    Public Function GetStatusColor() As Windows.Media.Color
        Select Case _OpinionStatus
            Case EnumOpinionStatus.Bullish
                Return Windows.Media.Colors.Green
            Case EnumOpinionStatus.Bearish
                Return Windows.Media.Colors.Red
            Case EnumOpinionStatus.Neutral
                Return Windows.Media.Colors.Yellow
            Case Else
                Return Windows.Media.Colors.Black
        End Select
    End Function

    Public Overrides Function Save() As XElement
        Dim mParent = MyBase.Save()
        ' Base save runs first, so the condition nests inside the element it produced.
        Condition.SaveToByKey(mParent, "Condition")
        Return mParent
    End Function

    Public Overrides Sub Load(ByVal e As System.Xml.Linq.XElement)
        MyBase.Load(e)
        ' A missing or unreadable condition is ignored, leaving the default MarketCondition in
        ' place.
        Try
            Condition.LoadByKey(e, "Condition")
        Catch
        End Try
    End Sub

    Public Overrides Function IsValid() As Boolean
        ' Clearing first keeps errors from earlier calls from accumulating.
        Errors.Clear()
        ApplyRules()

        If Me.Condition.IsValid = False Then
            ' Condition errors are tagged before merging so they can be told apart from this
            ' opinion's own.
            Condition.Errors.ApplyCategory("Opinion Condition")
            Errors.AddRange(Condition.Errors)
        End If

        Return (Not Errors.HasErrors)
    End Function



End Class
End Namespace
