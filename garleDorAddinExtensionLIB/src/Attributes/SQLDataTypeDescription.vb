Namespace Attributes

    ''' <summary>
    ''' The database column of a property: its SQL type, an optional size ("36", "max") and
    ''' whether it may hold NULL. The usage name is SQLDataTypeDescriptionAttribute, which derives from this class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class SQLDataTypeDescription : Inherits Attribute

        Public Property DataType As SqlDbType = SqlDbType.NVarChar
        Public Property Size As String
        Public Property IsNullAble As Boolean = True
        Public Property PrimaryKey As Boolean
        ''' <summary>True for a column the database numbers itself.</summary>
        Public Property IsIDENTITY As Boolean

        Public ReadOnly Property HasSize As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Size)
            End Get
        End Property

    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class SQLDataTypeDescriptionAttribute : Inherits SQLDataTypeDescription
    End Class

End Namespace
