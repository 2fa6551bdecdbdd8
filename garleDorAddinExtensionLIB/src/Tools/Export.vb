Namespace Tools

    ''' <summary>
    ''' Writes tables to files: comma separated, tab delimited, or an Excel workbook (XML spreadsheet).
    ''' </summary>
    Public NotInheritable Class Export

        ''' <summary>
        ''' The numbers are fixed per member. GetExtension maps Excel and TabDelimited to their own
        ''' extensions. Csv and any other value fall through to "csv".
        ''' </summary>
        Public Enum ExportFormats
            Csv = 0
            Excel = 1
            TabDelimited = 2
        End Enum

        ''' <summary>
        ''' The constructor is private because every member is Shared, so the class is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the extension without a dot. For example, Excel gives "xls" and TabDelimited
        ''' gives "txt".
        ''' </summary>
        Public Shared Function GetExtension(f As ExportFormats) As String
            Select Case f
                Case ExportFormats.Excel : Return "xls"
                Case ExportFormats.TabDelimited : Return "txt"
                Case Else : Return "csv"
            End Select
        End Function

        ''' <summary>Writes every table of the set to the file (one after another; one sheet each for Excel).</summary>
        Public Shared Function ExportData(ds As DataSet, Path As String, f As ExportFormats) As ExportArgument
            ' The result starts with CancelOrFailed True, the ExportArgument default. Only a
            ' completed write sets it False, so a caught failure leaves it True with the exception
            ' in Errors.
            Dim r As New ExportArgument With {.TargetFilePath = Path}
            Try
                If f = ExportFormats.Excel Then
                    ' The Excel choice writes SpreadsheetML text, not a binary workbook, under
                    ' whatever extension Path carries.
                    IO.File.WriteAllText(Path, ToSpreadsheetML(ds))
                Else
                    ' Tables are appended one after another, each with its own header line.
                    ' Several tables therefore end up stacked in one file.
                    Dim sep As String = If(f = ExportFormats.TabDelimited, vbTab, ",")
                    Dim sb As New Text.StringBuilder
                    For Each t As DataTable In ds.Tables
                        ' Passing -1 means all columns of each table.
                        sb.Append(ToDelimited(t, sep, -1))
                    Next
                    IO.File.WriteAllText(Path, sb.ToString)
                End If
                r.CancelOrFailed = False
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                r.Errors.Add(ex)
            End Try
            Return r
        End Function

        ''' <summary>Asks for a file and writes the whole table to it (comma separated).</summary>
        Public Shared Function ExportComplete(t As DataTable) As ExportArgument
            Return ExportComplete(t, -1)
        End Function

        ''' <summary>Asks for a file and writes one column of the table (the symbols), or all when Column is -1.</summary>
        Public Shared Function ExportComplete(t As DataTable, Column As Integer) As ExportArgument
            Dim r As New ExportArgument
            ' ShowDialog returns a nullable Boolean, so cancelling or closing the dialog returns r
            ' untouched: CancelOrFailed stays True and TargetFilePath stays Nothing.
            Dim d As New Microsoft.Win32.SaveFileDialog With {.Filter = "Comma separated (*.csv)|*.csv|Text (*.txt)|*.txt", .DefaultExt = "csv"}
            If d.ShowDialog() <> True Then Return r
            r.TargetFilePath = d.FileName
            Try
                ' The output is always comma separated, even when the .txt filter is picked.
                IO.File.WriteAllText(r.TargetFilePath, ToDelimited(t, ",", Column))
                r.CancelOrFailed = False
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                r.Errors.Add(ex)
            End Try
            Return r
        End Function

        ''' <summary>The table as delimited text with a header line; values holding the separator or quotes are quoted.</summary>
        Public Shared Function ToDelimited(t As DataTable, Separator As String, Column As Integer) As String
            Dim sb As New Text.StringBuilder
            ' A negative Column selects all columns in table order. Otherwise only that index is
            ' used; for example, Column 2 gives {2}. An index outside the table throws from
            ' t.Columns(c).
            Dim cols = If(Column < 0, Enumerable.Range(0, t.Columns.Count), {Column}).ToList
            sb.AppendLine(String.Join(Separator, cols.Select(Function(c) Quote(t.Columns(c).ColumnName, Separator))))
            For Each row As DataRow In t.Rows
                ' The invariant culture writes 1.5 as "1.5" in every locale, which is why values
                ' containing a comma get quoted rather than split. DBNull gives an empty field.
                sb.AppendLine(String.Join(Separator, cols.Select(Function(c) Quote(Convert.ToString(row(c), Globalization.CultureInfo.InvariantCulture), Separator))))
            Next
            Return sb.ToString
        End Function

        Private Shared Function Quote(v As String, Separator As String) As String
            If v Is Nothing Then Return ""
            ' For example, a"b becomes "a""b", and with a comma separator x,y becomes "x,y".
            ' Nothing becomes an empty field.
            If v.Contains(Separator) OrElse v.Contains("""") OrElse v.Contains(vbLf) Then Return """" & v.Replace("""", """""") & """"
            Return v
        End Function

        Private Shared Function ToSpreadsheetML(ds As DataSet) As String
            Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            ' Declaring the ss prefix makes the elements serialize as ss:Workbook, ss:Row and so
            ' on, instead of repeating the namespace on each element.
            Dim book As New XElement(ss + "Workbook", New XAttribute(XNamespace.Xmlns + "ss", ss))
            For Each t As DataTable In ds.Tables
                Dim table As New XElement(ss + "Table")
                table.Add(New XElement(ss + "Row", t.Columns.Cast(Of DataColumn).Select(Function(c) Cell(ss, c.ColumnName))))
                For Each row As DataRow In t.Rows
                    table.Add(New XElement(ss + "Row", row.ItemArray.Select(Function(v) Cell(ss, v))))
                Next
                ' An unnamed table takes "Sheet" plus its one-based position. For example, the
                ' third table becomes "Sheet3".
                book.Add(New XElement(ss + "Worksheet", New XAttribute(ss + "Name", If(t.TableName = "", "Sheet" & (ds.Tables.IndexOf(t) + 1), t.TableName)), table))
            Next
            ' The mso-application processing instruction marks the XML as an Excel sheet.
            ' XDocument.ToString leaves out any XML declaration.
            Return New XDocument(New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""), book).ToString
        End Function

        Private Shared Function Cell(ss As XNamespace, v As Object) As XElement
            ' Only these five types become Number cells. Short, Byte, Date, Boolean and DBNull are
            ' written as String cells.
            Dim isNumber = TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single
            ' Formatting with the invariant culture keeps numbers like 1.5 with a point in every
            ' locale. DBNull gives an empty cell.
            Return New XElement(ss + "Cell", New XElement(ss + "Data", New XAttribute(ss + "Type", If(isNumber, "Number", "String")), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        End Function

    End Class

End Namespace
