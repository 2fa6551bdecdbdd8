' Provides the common Period and pen settings for technical inputs, along with shared helpers that
' add validation messages to an error list. Period raises a change notification on every set, so
' bound views refresh. The default IsValid clears the list, requires Period above zero and reports
' whether any messages remain. Subclasses override it with their own checks.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class TechnicalInputBase
    Inherits LocalTechnicalBaseWithInputOutPuts

    Public Sub New()
        MyBase.New()
    End Sub

    Private _Period As Integer = 12
    Public Overridable Property Period As Integer
        Get
            Return _Period
        End Get
        Set(value As Integer)
            _Period = value
            Me.NotifyChange("Period")
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property

    Public Function PeriodBrushToColor(defaultcolor As Color) As Color
        ' Only a solid brush has a single color, so a missing pen, a missing brush or any other
        ' brush type returns the caller's fallback.
        If Period_Color IsNot Nothing AndAlso Period_Color.Brush IsNot Nothing AndAlso TypeOf Period_Color.Brush Is SolidColorBrush Then
            Return DirectCast(Period_Color.Brush, SolidColorBrush).Color
        Else
            Return defaultcolor
        End If
    End Function

    Public Overridable Property Period_Color As Pen = MyBase.GetDefaultPen

    Public Shared Sub AddMustBePositiveError(e As Abstracts.Errors, t As String, value As Double)
        If Not (value > 0) Then
            e.Add(t & " must be a postive number.")
        End If
    End Sub
    Public Shared Sub AddMustBeGreaterThanZeroError(e As Abstracts.Errors, t As String, value As Double)
        TechnicalInputBase.AddMustBeGreaterThan(e, t, value, 0)
    End Sub
    ''' <summary>
    ''' The limit is written into the message, so a limit of 0 produces "must be greater than 0.".
    ''' </summary>
    Public Shared Sub AddMustBeGreaterThan(e As Abstracts.Errors, t As String, value As Double, GreaterThanValue As Double)
        If Not (value > GreaterThanValue) Then
            e.Add(t & String.Format(" must be greater than {0}.", GreaterThanValue))
        End If
    End Sub
    ''' <summary>
    ''' Unlike AddMustBeGreaterThan, this check accepts a value equal to the limit.
    ''' </summary>
    Public Shared Sub AddMustBeGreaterThanEqualTo(e As Abstracts.Errors, t As String, value As Double, GreaterThanValue As Double)
        If Not (value >= GreaterThanValue) Then
            e.Add(t & String.Format(" must be greater than or equal to {0}.", GreaterThanValue))
        End If
    End Sub

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()

        ' Period is widened to Double for the check. A Period of 0 or less adds one message.
        AddMustBeGreaterThanZeroError(Errors, "Period", Period)

        Return Not Errors.HasErrors
    End Function

End Class
