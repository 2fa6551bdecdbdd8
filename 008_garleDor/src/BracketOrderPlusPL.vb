''' <summary>
''' Represents a BracketOrder enriched with additional properties to display cost
''' </summary>
Public NotInheritable Class BracketOrderPlusPL
    Public Sub New()
    End Sub

    Public Property Cost As String

    ''' <summary>
    ''' Display text; nothing here keeps it in step with Loss.
    ''' </summary>
    Public Property LossContent As String

    ''' <summary>
    ''' Single, unlike the Decimal differences below, so amounts can carry binary rounding error.
    ''' </summary>
    Public Property Loss As Single

    Public Property Profit As Single

    Public Property ProfitContent As String

    ''' <summary>
    ''' Difference from execution price
    ''' </summary>
    Public Property TargetDifference As Decimal
    ''' <summary>
    ''' Difference from execution price
    ''' </summary>
    Public Property StopDifference As Decimal
End Class
