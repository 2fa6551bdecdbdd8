Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts

    ''' <summary>
    ''' The base of the program's model objects: a GUID that identifies the object in stores,
    ''' layouts and database tables, the dirty and removal marks the stores act on, the data route
    ''' it belongs to and the problems found while validating or processing it.
    ''' </summary>
    <Serializable()> Public Class BaseAbstract
        Inherits SuperSubBaseAbstract
        Implements IComparable(Of BaseAbstract)

        Private _ItemGUID As String = Guid.NewGuid.ToString

        <Display(AutoGenerateField:=False), Bindable(False), Attributes.ShowDatabaseField, Attributes.SQLDataTypeDescription(DataType:=SqlDbType.NVarChar, Size:="36", PrimaryKey:=True, IsNullAble:=False)> Public Property ItemGUID As String
            Get
                Return _ItemGUID
            End Get
            Set(value As String)
                _ItemGUID = value
                NotifyChange("ItemGUID")
            End Set
        End Property

        ''' <summary>Which row of a pool or list this item is, for finding it again (DataPool.GetByRowID, a saved selection): by default its ItemGUID.</summary>
        <Display(AutoGenerateField:=False), Bindable(False)> Public Overridable ReadOnly Property RowID As String
            Get
                Return ItemGUID
            End Get
        End Property

        ''' <summary>A list saved as one element holding each item's own element (read back by the owner's Load).</summary>
        Protected Shared Function SaveItems(Name As String, l As IEnumerable(Of SuperBaseAbstract)) As XElement
            Dim c = CreateNewXElement(Name)
            If l IsNot Nothing Then
                For Each i In l
                    c.Add(i.Save)
                Next
            End If
            Return c
        End Function

        ''' <summary>o loaded from e, for reading back a list that SaveItems wrote.</summary>
        Protected Shared Function Loaded(Of T As SuperBaseAbstract)(o As T, e As XElement) As T
            o.Load(e)
            Return o
        End Function

        <Display(AutoGenerateField:=False), Bindable(False)> Public Property Key As String
        <Display(AutoGenerateField:=False), Bindable(False)> Public Property IsDirty As Boolean
        <Display(AutoGenerateField:=False), Bindable(False)> Public Property MarkedForRemoval As Boolean
        <Display(AutoGenerateField:=False), Bindable(False)> Public Property DataSourceRoute As Addin.AddInDataApplication.EnumDataSourceRoute

        Public Sub MarkIsDirty()
            IsDirty = True
        End Sub

        Public Sub MarkForRemoval()
            MarkedForRemoval = True
        End Sub

        ''' <summary>Gives this object a new identity, so a copy is not taken for its original.</summary>
        Public Overridable Sub ReIssueGUID()
            ItemGUID = Guid.NewGuid.ToString
        End Sub

        Public Sub RenewGUID()
            ReIssueGUID()
        End Sub

        ''' <summary>The table the database keeps objects of this type in: the type's name.</summary>
        Public Overridable Function GetDatabaseTableName() As String
            Return Me.GetType.Name
        End Function

        ''' <summary>Sets this object's properties from the columns of a database row with the same names (an enum from its stored number, as text, the form SetProperty reads).</summary>
        Public Sub ReadFrom(r As System.Data.DataRow)
            If r Is Nothing Then Exit Sub
            For Each p In Me.GetType.GetProperties
                If CanReadWrite(p) AndAlso r.Table.Columns.Contains(p.Name) AndAlso Not r.IsNull(p.Name) Then
                    SetPropertyByName(Me, p.Name, If(p.PropertyType.IsEnum, r(p.Name).ToString, r(p.Name)))
                End If
            Next
        End Sub

        ''' <summary>Writes this object's saved properties into the columns of a database row with the same names.</summary>
        Public Sub WriteToRow(r As System.Data.DataRow)
            If r Is Nothing Then Exit Sub
            For Each p In Me.GetType.GetProperties
                If CanReadWrite(p) AndAlso r.Table.Columns.Contains(p.Name) Then
                    Dim v = p.GetValue(Me, Nothing)
                    r(p.Name) = If(v Is Nothing, CObj(DBNull.Value), If(TypeOf v Is [Enum], Convert.ToInt32(v), v))
                End If
            Next
        End Sub

        ''' <summary>How a grid shows the property: prices and amounts with two decimals, times as date and time.</summary>
        Public Function GetStringFormat(p As Reflection.PropertyInfo) As String
            If p Is Nothing Then Return Nothing
            Select Case Type.GetTypeCode(p.PropertyType)
                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : Return "N2"
                Case TypeCode.DateTime : Return "g"
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>Whether e stands for the same item as this one (by default: the same ItemGUID).</summary>
        Public Overridable Function IsTheSame(e As BaseAbstract) As Boolean
            Return e IsNot Nothing AndAlso CommonShared.StringEquals(ItemGUID, e.ItemGUID)
        End Function

        ''' <summary>The sort order of items (by default: by ItemGUID, so only the same item compares equal); a type with a natural order overrides it.</summary>
        Public Overridable Function CompareTo(other As BaseAbstract) As Integer Implements IComparable(Of BaseAbstract).CompareTo
            If other Is Nothing Then Return 1
            Return String.CompareOrdinal(ItemGUID, other.ItemGUID)
        End Function

    End Class

End Namespace
