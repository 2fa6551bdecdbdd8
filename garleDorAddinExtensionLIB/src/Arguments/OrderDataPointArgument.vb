Namespace Arguments

    ''' <summary>Asks for one figure (Data_Point_Type) of an account or of the order it concerns.</summary>
    <Serializable()> Public Class OrderDataPointArgument
        Inherits Abstracts.BaseAbstract

        Public Property accountID As String
        Public Property AssociatedOrder As Abstracts.Order
        Public Property Data_Point_Type As Addin.AddInOrderApplication.EnumOrderDatPointType

    End Class

End Namespace
