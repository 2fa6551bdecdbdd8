' Shows a list of name/value pairs as pairs of labels that flow and wrap inside WrapPanel1. Each
' pair gets its own grid with one row and two columns, holding the name on the left and the value
' on the right. The public Row and Col act as sizing templates. Their sizes are copied into every
' new grid, so later changes affect only pairs added afterwards. Clear and Dispose both empty the
' panel.
Imports System.Windows.Controls
Imports garleDor.Abstracts

Public NotInheritable Class NameValueView
    Implements IDisposable

    ''' <summary>
    ''' Neither Row nor Col is ever placed in a grid. Only their Height or Width and their Min and
    ''' Max values are read by Add.
    ''' </summary>
    Public Row As New RowDefinition
    Public Col As New ColumnDefinition
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Col.MinWidth = 120
        Row.MinHeight = 24

    End Sub

    Public Sub Clear()
        WrapPanel1.Children.Clear()
    End Sub

    Public Sub Add(v As BaseAbstract, PropertyNames As List(Of String))

        ' Pairs appear in list order, and an empty list adds nothing.
        For Each p In PropertyNames
            ' v must really be a SuperSubBaseAbstract, or DirectCast throws InvalidCastException.
            Add(DirectCast(v, SuperSubBaseAbstract).GetPropertyDisplayName(p), DirectCast(v, SuperSubBaseAbstract).GetValueByName(p))
        Next

    End Sub
    Public Sub Add(Name As String, Value As Object)

        Dim l As New Label
        l.Content = Name

        Dim v As New Label
        v.Content = Value

        Dim g As New Grid

        ' A WPF row or column definition can belong to only one grid, so fresh copies are made for
        ' every call.
        Dim newRow As New RowDefinition
        Dim newCol As New ColumnDefinition

        Dim colV As New ColumnDefinition

        With newCol
            .Width = Col.Width
            .MaxWidth = Col.MaxWidth
            .MinWidth = Col.MinWidth
        End With

        With colV
            .Width = Col.Width
            .MaxWidth = Col.MaxWidth
            .MinWidth = Col.MinWidth
        End With

        With newRow
            .Height = Row.Height
            .MaxHeight = Row.MaxHeight
            .MinHeight = Row.MinHeight

        End With

        With g
            .ColumnDefinitions.Add(newCol)
            .ColumnDefinitions.Add(colV)

            .RowDefinitions.Add(newRow)
        End With

        Grid.SetRow(l, 0)
        Grid.SetRow(v, 0)


        Grid.SetColumn(l, 0)
        Grid.SetColumn(v, 1)

        With g.Children
            .Add(l)
            .Add(v)
        End With

        ' Because every pair is a separate grid, the wrap panel can move whole pairs to a new
        ' line.
        WrapPanel1.Children.Add(g)

    End Sub

    ' To detect redundant calls
    Private _disposed As Boolean


    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ' Free other state (managed objects).
                WrapPanel1.Children.Clear()
            End If

        End If
        ' The flag is set either way, so repeated Dispose calls do nothing.
        Me._disposed = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
