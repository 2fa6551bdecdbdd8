''' <summary>
''' Carries a point list, a critical-point type and a point index together as one argument object.
''' </summary>
Public NotInheritable Class SimplifyTaskArgument
    Public CriticalPointType As Simplifynet.SimplifyUtility.EnumCriticalPointType
    Public Points As List(Of garleDorPoint)
    Public PointIndex As Integer
    Public Sub New()
    End Sub

    ''' <summary>
    ''' CustomPointIndex is stored as PointIndex, and the list is kept by reference.
    ''' </summary>
    Public Sub New(ByVal sp As List(Of garleDorPoint), ByVal t As Simplifynet.SimplifyUtility.EnumCriticalPointType, CustomPointIndex As Integer)
        Me.Points = sp
        CriticalPointType = t
        PointIndex = CustomPointIndex
    End Sub
End Class
