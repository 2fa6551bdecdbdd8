' Stops a DynamicDataDisplay viewport from zooming in below an optional minimum data width and
' height. Apply checks each axis on its own, and a null minimum turns off the check for that axis.
' Setting a minimum through its property raises the restriction's change notification, while the
' constructor sets both without notifying.
Imports Microsoft.Research.DynamicDataDisplay.ViewportRestrictions

Public NotInheritable Class GSHWZoomRestriction
    Inherits ViewportRestriction

    Private m_minWidth As Double?
    Private m_minHeight As Double?

    Public Sub New(ByVal width As Double?, ByVal height As Double?)
        Me.m_minWidth = width
        m_minHeight = height
    End Sub

    Public Property MinWidth As Double?
        Get
            Return Me.m_minWidth
        End Get
        Set(ByVal value As Double?)
            ' Nullable.Equals counts two nulls as equal, so setting the same value or null again
            ' raises no change.
            If Not Nullable.Equals(Me.m_minWidth, value) Then
                Me.m_minWidth = value
                RaiseChanged()
            End If
        End Set
    End Property

    Public Property MinHeight As Double?
        Get
            Return m_minHeight
        End Get
        Set(ByVal value As Double?)
            If Not Nullable.Equals(m_minHeight, value) Then
                m_minHeight = value
                RaiseChanged()
            End If
        End Set
    End Property

    Public Overrides Function Apply(ByVal previousDataRect As Microsoft.Research.DynamicDataDisplay.DataRect, ByVal proposedDataRect As Microsoft.Research.DynamicDataDisplay.DataRect, ByVal viewport As Microsoft.Research.DynamicDataDisplay.Viewport2D) As Microsoft.Research.DynamicDataDisplay.DataRect
        ' The new rectangle starts empty and each of its four fields is filled below from either
        ' the proposed or the previous rectangle.
        Dim newDataRect As New Microsoft.Research.DynamicDataDisplay.DataRect()

        ' A width that is too narrow keeps the previous left edge and is raised to the minimum;
        ' with minimum 10, previous XMin 5 and proposed width 4, the result is XMin 5 and width
        ' 10.
        If (Me.MinWidth.HasValue AndAlso proposedDataRect.Width < Me.MinWidth.Value) Then
            newDataRect.XMin = previousDataRect.XMin
            newDataRect.Width = MinWidth.Value
        Else
            newDataRect.XMin = proposedDataRect.XMin
            newDataRect.Width = proposedDataRect.Width
        End If

        ' The vertical axis follows the same rule: a height that is too small keeps the previous
        ' YMin and uses MinHeight.
        If (Me.MinHeight.HasValue AndAlso proposedDataRect.Height < Me.MinHeight.Value) Then
            newDataRect.YMin = previousDataRect.YMin
            newDataRect.Height = MinHeight.Value
        Else
            newDataRect.YMin = proposedDataRect.YMin
            newDataRect.Height = proposedDataRect.Height
        End If
        Return newDataRect
    End Function

End Class
