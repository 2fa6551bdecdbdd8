' Builds, styles and persists DataGrid columns for objects derived from BaseAbstract. Each column
' name is turned into a property through the object's lookup helpers, which supply the header
' text, the bound member name and a string format for a read-only text column. The instance
' methods raise BeforeAddBindedColumns before each column, so a handler matching the template
' attachers' signature can add a template column from application resources and clear UseDefault
' to skip the text column. Column order, width and sort settings go to and from XML elements named
' after the grid's Name, so save and load must see the same Name. A hyperlink button that
' navigates in code and a string-to-image converter sit alongside.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Reflection
Imports garleDor.Abstracts
Imports System.Windows.Media
Imports System.Windows.Data
Public NotInheritable Class GridManager
    ''' <summary>
    ''' UseDefault is passed ByRef, so a handler that sets it to False tells the raising loop not to
    ''' add its default text column for that field.
    ''' </summary>
    Friend Delegate Sub BeforeAddBindedColumnsEventHandler(ByVal c As DataGrid, ByVal e As GridManagerColumnBindArgument, ByRef UseDefault As Boolean)
    Public Delegate Sub OnColumnBindedEventHandler(ByVal g As DataGrid, ByVal DisplayName As String, ByVal Fieldname As String)
    Public Shared Function GetHighlightColor() As Color
        Return Colors.Yellow
    End Function

    ''' <summary>
    ''' The cell template is looked up by the key FieldNameKey_FieldName, so key "Quote" and field
    ''' "lastTrade" give "Quote_lastTrade". SortMemberPath is the field name so the template column
    ''' still sorts. Any exception is caught, and the grid then gets no column for that field.
    ''' </summary>
    Public Shared Sub Attach_Templates(ByVal g As DataGrid, ByVal e As GridManagerColumnBindArgument)
        Try
            Dim c As New DataGridTemplateColumn With {.Header = e.DisplayName, .CellTemplate = Application.Current.Resources(String.Format("{0}_{1}", e.FieldNameKey, e.FieldName)), _
                                                      .SortMemberPath = e.FieldName,
                                                      .CanUserSort = True}
            g.Columns.Add(c)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles only the four quote fields: it sets the resource prefix to "Quote", clears
    ''' UseDefault and adds the template column. Any other field leaves UseDefault True, so the
    ''' caller adds a text column.
    ''' </summary>
    Public Shared Sub Attach_Quote_Templates(ByVal g As DataGrid, ByVal e As GridManagerColumnBindArgument, ByRef UseDefault As Boolean)
        Select Case e.FieldName
            Case "lastTrade", "Change", "ChangePCTN", "dirLast"
                e.FieldNameKey = "Quote"
                UseDefault = False
                Attach_Templates(g, e)
        End Select
    End Sub

    ''' <summary>
    ''' Same pattern as the quote handler, but only for "marketValue", using the "AccountPosition"
    ''' resource prefix.
    ''' </summary>
    Public Shared Sub Attach_AccountPosition_Templates(ByVal g As DataGrid, ByVal e As GridManagerColumnBindArgument, ByRef UseDefault As Boolean)
        Select Case e.FieldName
            Case "marketValue"
                e.FieldNameKey = "AccountPosition"
                UseDefault = False
                Attach_Templates(g, e)
        End Select
    End Sub
    Friend Event BeforeAddBindedColumns As BeforeAddBindedColumnsEventHandler
    Public Event OnColumnBinded As OnColumnBindedEventHandler
    ''' <summary>
    ''' Row and alternating-row backgrounds both copy the grid background, so rows show no
    ''' alternating stripe.
    ''' </summary>
    Public Shared Sub SetStyle(ByVal g As DataGrid)
        With g
            .AlternatingRowBackground = g.Background
            .RowBackground = g.Background
            .SelectionMode = DataGridSelectionMode.Single
            .GridLinesVisibility = DataGridGridLinesVisibility.All
            .HeadersVisibility = DataGridHeadersVisibility.Column
            .FontSize = 10
        End With

    End Sub

    Public Shared Sub ManageGrid(ByVal g As DataGrid)
        SetStyle(g)
    End Sub

    ''' <summary>
    ''' In VB, comparing a String with Nothing using = is also True for "", so an empty member name
    ''' returns early, like a name that resolves to no property.
    ''' </summary>
    Public Shared Sub AddDataGridTextColumn(ByVal g As DataGrid, ByVal o As BaseAbstract, ByVal MemberName As String)
        If MemberName = Nothing Then Exit Sub
        Dim pa = o.GetPropertyInfo(MemberName)
        If pa Is Nothing Then Exit Sub
        AddDataGridTextColumn(g, o.GetPropertyDisplayName(pa), pa.Name, o.GetStringFormat(pa))
    End Sub

    ''' <summary>
    ''' Both the header and the field name must be non-empty. The sort path equals the binding path,
    ''' so clicking the header sorts on the same property that is displayed.
    ''' </summary>
    Public Shared Sub AddDataGridTextColumn(ByVal g As DataGrid, ByVal Headername As String, ByVal BindedFieldName As String, ByVal StringFormat As String)
        Try
            If Not (Headername = Nothing OrElse BindedFieldName = Nothing) Then
                Dim tc As New DataGridTextColumn
                With tc
                    .Header = Headername
                    .Binding = New System.Windows.Data.Binding(BindedFieldName)
                    .SortMemberPath = BindedFieldName
                    .Binding.StringFormat = StringFormat
                    .IsReadOnly = True
                End With
                g.Columns.Add(tc)
                tc = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub ApplyBindedColumnsWithIntercept(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of DataColumn))
        ApplyBindedColumnsWithIntercept(g, tq, d, "")
    End Sub

    ''' <summary>
    ''' An empty list returns before Clear, so the grid keeps its current columns; the List(Of
    ''' String) overload clears even when the list is empty. One argument object is reused for every
    ''' column, so a FieldNameKey that a handler overwrites carries over to later columns.
    ''' </summary>
    Friend Sub ApplyBindedColumnsWithIntercept(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of DataColumn), ByVal FieldNameKey As String)
        If d.Count = 0 Then Exit Sub
        g.Columns.Clear()
        Dim UseDefault As Boolean
        Dim g_ColumnBindArgument As New GridManagerColumnBindArgument With {.FieldNameKey = FieldNameKey}
        Dim columnProperty As PropertyInfo
        For Each dataColumn In d
            ' Each column has its own Try, so a failure in a handler or a lookup drops only that
            ' column and the loop continues.
            Try
                UseDefault = True
                g_ColumnBindArgument.DisplayName = tq.GetPropertyDisplayName(dataColumn.Header)

                columnProperty = tq.GetPropertyInfo(dataColumn.Header)
                ' Saved headers that no longer match a property are skipped, and no event is
                ' raised for them.
                If columnProperty Is Nothing Then Continue For
                g_ColumnBindArgument.FieldName = columnProperty.Name

                RaiseEvent BeforeAddBindedColumns(g, g_ColumnBindArgument, UseDefault)

                If UseDefault Then
                    AddDataGridTextColumn(g, tq, g_ColumnBindArgument.FieldName)
                    ' OnColumnBinded fires only for columns added as default text columns, not for
                    ' ones a handler replaced.
                    RaiseEvent OnColumnBinded(g, g_ColumnBindArgument.DisplayName, g_ColumnBindArgument.FieldName)
                End If
            Catch
            End Try
        Next
    End Sub

    Public Shared Sub ApplyBindedColumns(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of DataColumn))
        g.Columns.Clear()
        For Each dataColumn In d
            AddDataGridTextColumn(g, tq, dataColumn.Header)
        Next
    End Sub

    Friend Sub ApplyBindedColumnsWithIntercept(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of String))
        ApplyBindedColumnsWithIntercept(g, tq, d, "")
    End Sub

    Friend Sub ApplyBindedColumnsWithIntercept(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of String), ByVal FieldNameKey As String)
        g.Columns.Clear()
        Dim UseDefault As Boolean
        Dim g_ColumnBindArgument As New GridManagerColumnBindArgument With {.FieldNameKey = FieldNameKey}
        For Each dataColumn In d
            Try
                UseDefault = True

                g_ColumnBindArgument.DisplayName = tq.GetPropertyDisplayName(dataColumn)
                ' If the lookup gives Nothing, reading .Name throws and the Catch skips the
                ' column. This overload never raises OnColumnBinded.
                g_ColumnBindArgument.FieldName = tq.GetPropertyInfo(dataColumn).Name

                RaiseEvent BeforeAddBindedColumns(g, g_ColumnBindArgument, UseDefault)

                If UseDefault Then AddDataGridTextColumn(g, tq, g_ColumnBindArgument.FieldName)

            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Shared Sub ApplyBindedColumns(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal d As List(Of String))
        g.Columns.Clear()
        For Each dataColumn In d
            AddDataGridTextColumn(g, tq, dataColumn)
        Next
    End Sub

    ''' <summary>
    ''' Column names come from the keys of SourceInItems, in that collection's enumeration order.
    ''' </summary>
    Public Shared Sub ApplyBindedColumns(ByVal g As DataGrid, ByVal tq As BaseAbstract, ByVal a As ItemInOrOutManager)
        g.Columns.Clear()
        For Each dataColumn In a.SourceInItems
            AddDataGridTextColumn(g, tq, dataColumn.Key)
        Next
    End Sub

    Public Shared Sub ConfigureGridColumns(ByVal g As DataGrid, ByVal q As BaseAbstract, ByVal columnConfigure As garleDor.IColumnConfigure)
        Dim dialog As New GridColumnsConfigurationDialog
        dialog.Show(g, q, columnConfigure)

    End Sub

    ''' <summary>
    ''' For each position from 0 to Count-1, scans every column for the one at that DisplayIndex, so
    ''' the list follows on-screen order. For example, A at index 1 and B at index 0 give B, then A.
    ''' Hidden columns are left out. Header stores SortMemberPath, which is the bound field name,
    ''' not the visible header text.
    ''' </summary>
    Public Shared Function GetColumnsByDisplayIndex(ByVal g As DataGrid) As List(Of DataColumn)
        Dim l As New List(Of DataColumn)
        For i As Integer = 0 To g.Columns.Count - 1
            For Each c In g.Columns
                If c.DisplayIndex = i Then
                    If c.Visibility = Windows.Visibility.Visible Then
                        Dim cx As New DataColumn
                        With cx
                            .Header = c.SortMemberPath
                            .Width = CSng(c.ActualWidth)
                            .DisplayIndex = c.DisplayIndex
                        End With
                        If cx.IsValid Then l.Add(cx)
                        Exit For
                    End If
                End If
            Next
        Next
        Return l
    End Function

    ''' <summary>
    ''' Reads the &lt;GridName_SortInfo&gt; child. Each entry's Direction defaults to 0 (Ascending)
    ''' and its PropertyName to "symbol". Entries are added to sorts without clearing it first, so
    ''' calling this twice duplicates them.
    ''' </summary>
    Public Shared Sub LoadSortInfo(ByVal g As DataGrid, ByVal e As XElement, ByVal sorts As SortDescriptionCollection)
        Try
            Dim ce = e.Element(g.Name & "_SortInfo") : If ce Is Nothing Then Exit Sub
            Dim s As New SortDescription

            For Each c In ce.Elements()
                s = New SortDescription
                s.Direction = BaseAbstract.LoadAttributeShared(c, "Direction", 0) : s.PropertyName = BaseAbstract.LoadAttributeShared(c, "PropertyName", "symbol")
                sorts.Add(s)
            Next
            s = Nothing
            ce = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function LoadColumnInfo(ByVal g As DataGrid, ByVal e As XElement) As List(Of DataColumn)
        Return LoadColumnInfo(g, e, True)
    End Function

    ''' <summary>
    ''' Reads the &lt;GridName_ColumnInfo&gt; child that SaveColumnInfo writes. Header defaults to
    ''' Nothing and Width and DisplayIndex to 0, and entries that fail IsValid are dropped.
    ''' </summary>
    Public Shared Function LoadColumnInfo(ByVal g As DataGrid, ByVal e As XElement, ByVal ClearGridColumns As Boolean) As List(Of DataColumn)
        Dim l As New List(Of DataColumn)
        Dim d As DataColumn
        Try
            Dim c = e.Element(String.Concat(g.Name, "_ColumnInfo"))
            If Not c Is Nothing Then
                For Each ce In c.Elements
                    d = New DataColumn With {.Header = Abstracts.BaseAbstract.LoadAttributeShared(ce, "Column", Nothing), _
                                             .Width = Abstracts.BaseAbstract.LoadAttributeShared(ce, "Width", 0), _
                                           .DisplayIndex = Abstracts.BaseAbstract.LoadAttributeShared(ce, "DisplayIndex", 0)}

                    If d.IsValid Then l.Add(d)
                Next
                d = Nothing
            End If

        Catch
        End Try
        ' Columns are cleared only when asked and when at least one valid entry loaded, so a
        ' missing or unreadable layout leaves the existing columns. The caller rebuilds the
        ' columns from the returned list.
        If ClearGridColumns AndAlso l.Count > 0 Then g.Columns.Clear()
        Return l
    End Function

    ''' <summary>
    ''' Writes one Column element per visible column in display order. Width is the rendered
    ''' ActualWidth, so a reload restores the size the user last saw.
    ''' </summary>
    Public Shared Function SaveColumnInfo(ByVal g As DataGrid) As XElement

        Dim c As XElement, ce As XElement : c = Abstracts.BaseAbstract.CreateNewByName(g.Name & "_ColumnInfo")
        If g Is Nothing Then Return c
        Dim l = GetColumnsByDisplayIndex(g)
        For Each dataColumn In l
            ce = BaseAbstract.CreateNewByName("Column")
            Abstracts.BaseAbstract.SaveAttributeShared(ce, "Column", dataColumn.Header)
            Abstracts.BaseAbstract.SaveAttributeShared(ce, "Width", dataColumn.Width)
            Abstracts.BaseAbstract.SaveAttributeShared(ce, "DisplayIndex", dataColumn.DisplayIndex)
            c.Add(ce)
        Next
        ce = Nothing
        l = Nothing
        Return c
    End Function
    ''' <summary>
    ''' SortDescriptions is read by casting ItemsSource to ICollectionView. For any other source the
    ''' cast throws, and the empty element is returned. Direction is stored as an integer to match
    ''' the numeric default in LoadSortInfo.
    ''' </summary>
    Public Shared Function SaveSortInfo(ByVal g As DataGrid) As XElement
        Dim ce As XElement : ce = Abstracts.BaseAbstract.CreateNewByName(g.Name & "_SortInfo")
        Try
            If Not g Is Nothing AndAlso Not g.ItemsSource Is Nothing Then
                Dim sorts = CType(g.ItemsSource, System.ComponentModel.ICollectionView).SortDescriptions
                Dim c As XElement
                If Not sorts Is Nothing Then
                    For Each s In sorts
                        c = BaseAbstract.CreateNewByName("Sort")
                        BaseAbstract.SaveAttributeShared(c, "Direction", CInt(s.Direction)) : BaseAbstract.SaveAttributeShared(c, "PropertyName", s.PropertyName)
                        ce.Add(c)
                    Next
                End If
                sorts = Nothing
                c = Nothing
            End If
        Catch ex As Exception

        End Try
        Return ce
    End Function
End Class

''' <summary>
''' Navigates from code by setting NavigateUri and TargetName and then calling OnClick, the same
''' path a user click takes.
''' </summary>
Public NotInheritable Class HyperLankEx
    Inherits HyperlinkButton
    Public Sub Navigate(ByVal ul As String)
        ' New Uri(String) accepts only absolute URIs and throws UriFormatException for relative or
        ' malformed text.
        Navigate(New Uri(ul))
    End Sub
    Public Sub Navigate(ByVal ul As Uri)
        ' With no target given, "_blank" is used.
        Navigate(ul, "_blank")
    End Sub
    Public Sub Navigate(ByVal ul As Uri, ByVal target As String)
        Me.NavigateUri = ul
        Me.TargetName = target
        Me.OnClick()
    End Sub
End Class

''' <summary>
''' Convert passes the bound value to ImageSourceConverter.ConvertFromString, which parses it as an
''' image location. ConvertBack returns UnsetValue, so the binding works in one direction only.
''' </summary>
Public MustInherit Class ImageConvertorBase(Of t)
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return New ImageSourceConverter().ConvertFromString(value)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return DependencyProperty.UnsetValue
    End Function


End Class

''' <summary>
''' Closes the generic base with ImageSource, giving a non-generic type that markup can create.
''' </summary>
Public NotInheritable Class ImageConvertor
    Inherits ImageConvertorBase(Of ImageSource)

End Class
