' Strategy utility step that reads or writes one Excel cell through Office interop. Get(input)
' resolves the workbook: it looks in shared static data under the input's file key with this
' class's name as owner, and only when nothing is stored does it open the file, asking the user to
' pick one if no path is set, and store the result so later calls reuse it. Get(input, workbook)
' then picks a worksheet by the sheet selector, and the generic Set and Get convert the configured
' cell value to or from the requested type. Each layer returns its errors on a GenericResponse,
' and the caller copies them outward and stops.
Imports garleDor.Addin
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports garleDor.Response

#Region "ADDIN GLOBAL - Flag addin when class added"
#Disable Warning BC42303 ' XML comment block must precede the language element to which it applies
''' <summary>
''' ADDIN GLOBAL - Flag addin when class added 
''' </summary>
#Enable Warning BC42303 ' XML comment block must precede the language element to which it applies
#End Region
<Serializable()> Public NotInheritable Class Microsoft_Excel_Connector : Inherits StrategyUtilityBase ' ADDIN - Change name to your algo object needed and make sure the name of the file and class match exactly
#Region "Addin Info - Please populate information below to describe your addin."

#Region "Class info"
    ''' <summary>
    ''' A new info object is built on each read; it describes this class as an execution-step addin
    ''' under a fixed GUID.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Flow_Switch : Microsoft Excel Connector",
                                            .Description = "Used to control strategy flow using input and output parameters using Microsoft Excel.",
                                            .UniqueGUID = "DEC22304-2507-442D-A675-C5767A6E74FD",
                                            .AddinType = AddinClassInfo.EnumAddinType.ExecutionStep,
                                            .Version = 1,
                                            .Released = New Date(2018, 10, 3)}
        End Get
    End Property
#End Region
#End Region

#Region " "
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Long) As IntPtr
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
#End Region

#Region " "

    ''' <summary>
    ''' Maps the input's data-type choice to a .NET type; any value not listed falls back to
    ''' Decimal. Example: DateTime_Type gives Date, BOOLEAN_Type gives Boolean.
    ''' </summary>
    Private Function ConvertToType(ByVal excelDataType As Microsoft_Excel_ConnectorInput.EnumMicrosoftExcelDataTypes) As Type
        Select Case excelDataType
            Case Microsoft_Excel_ConnectorInput.EnumMicrosoftExcelDataTypes.BOOLEAN_Type
                Return GetType(Boolean)
            Case Microsoft_Excel_ConnectorInput.EnumMicrosoftExcelDataTypes.DECIMAL_Type
                Return GetType(Decimal)
            Case Microsoft_Excel_ConnectorInput.EnumMicrosoftExcelDataTypes.STRING_Type
                Return GetType(String)
            Case Microsoft_Excel_ConnectorInput.EnumMicrosoftExcelDataTypes.DateTime_Type
                Return GetType(Date)
            Case Else
                Return GetType(Decimal)
        End Select
    End Function

#End Region
#Region "Set - Data to file"
    ''' <summary>
    ''' Resolves the workbook, then the worksheet, returning at the first step that reports errors.
    ''' Success is shown only by the absence of errors, since Data is not assigned here. A value
    ''' that cannot be converted to DataType, for example non-numeric text written as Decimal,
    ''' throws inside Convert.ChangeType and comes back as an error.
    ''' </summary>
    Private Function [Set](Of DataType)(ByVal input As Microsoft_Excel_ConnectorInput) As GenericResponse(Of Boolean)
        Dim _performSetResult As New GenericResponse(Of Boolean)
        Try
            Dim _workbookResult As GenericResponse(Of Microsoft.Office.Interop.Excel.Workbook) = [Get](input)
            If _workbookResult.HasErrors Then
                _performSetResult.AddError(_workbookResult.Errors)
                Return _performSetResult
            Else
                Dim _worksheetResult As GenericResponse(Of Microsoft.Office.Interop.Excel.Worksheet) = [Get](input, _workbookResult.Data)

                If _worksheetResult.HasErrors Then
                    _performSetResult.AddError(_worksheetResult.Errors)
                    Return _performSetResult
                End If

                ' Cells takes row and column indices (1-based in Excel); Missing.Value passes the
                ' optional range value type argument as omitted.
                CType(_worksheetResult.Data.Cells(input.Excel_Cell_Row_Index, input.Excel_Cell_Column_Index), Microsoft.Office.Interop.Excel.Range).Value(Missing.Value) = Convert.ChangeType(input.Output_Value, GetType(DataType))
            End If
        Catch ex As Exception
            _performSetResult.AddError(ex)
        End Try
        Return _performSetResult
    End Function

    Private Function [Get](ByVal input As Microsoft_Excel_ConnectorInput) As GenericResponse(Of Microsoft.Office.Interop.Excel.Workbook)
        Dim _workbook As New GenericResponse(Of Microsoft.Office.Interop.Excel.Workbook)
        Try
            ' With no key given, the path itself becomes the key and is written back to the input,
            ' so inputs with the same path share one stored workbook.
            If input.My_Unique_File_Key = Nothing AndAlso Not input.Excel_Path = Nothing Then
                input.My_Unique_File_Key = input.Excel_Path
            End If
            If input.My_Unique_File_Key = Nothing Then
                _workbook.AddError("My_Unique_File_Key not set")
                Return _workbook
            End If
            Dim _uniqueFileKey As String = input.My_Unique_File_Key

            Dim _staticExtFileKey As String = "__Microsoft_Excel_Path"
            ' The stored entry is looked up by key and owner name together; a workbook is opened
            ' and registered only when that pair is missing.
            If _uniqueFileKey = Nothing OrElse Not input.garleDor.Data.StaticData.ContainsKey(_uniqueFileKey, Me.GetType().Name) Then

                Dim _workbook_result As Microsoft.Office.Interop.Excel.Workbook

                ' Without a path the user picks a file; cancelling ends with the dialog's "No file
                ' selected" error, and the chosen path is kept on the input for later calls.
                If input.Excel_Path = Nothing Then
                    Dim mresult = MapExcelSource()
                    If mresult.HasErrors Then
                        _workbook.AddError(mresult.Errors)
                        Return _workbook
                    End If
                    input.Excel_Path = mresult.Data.FullName
                End If
                'SET SESSION DATA
                input.Session(_staticExtFileKey) = input.Excel_Path

                ' OpenWorkbooks returns an empty list when opening fails, so FirstOrDefault gives
                ' Nothing and the error below is reported.
                _workbook_result = OpenWorkbooks(input).FirstOrDefault

                If _workbook_result Is Nothing Then
                    _workbook.AddError("Could not obtain excel workbook.")
                    Return _workbook
                End If

                ' The workbook is stored inside an ownership credential named after this class,
                ' matching the owner name used for lookup and removal.
                Dim _workbookCred As New Data.Collections.OwnershipCrendential(Of Object)(Me.GetType().Name, _workbook_result)
                input.garleDor.Data.StaticData.Add(_uniqueFileKey, _workbookCred)
            End If
            ' Both paths, freshly opened or already stored, read the workbook back from static
            ' data.
            _workbook.Data = DirectCast(input.garleDor.Data.StaticData(_uniqueFileKey, Me.GetType().Name), Microsoft.Office.Interop.Excel.Workbook)
            ' Reading Title probes the COM object; if it no longer responds the read throws. With
            ' Attempt_To_Reload_File the stored entry is removed so the next call opens the file
            ' again, while this call still returns the stored object without an error.
            Try
                Dim _hastitle As Boolean = _workbook.Data.Title = Nothing
            Catch ex As Exception
                Select Case input.When_Excel_Sheet_Disconnects
                    Case Microsoft_Excel_ConnectorInput.When_Excel_Sheet_DisconnectsType.Attempt_To_Reload_File
                        input.garleDor.Data.StaticData.Remove(_uniqueFileKey, Me.GetType().Name)
                End Select
            End Try
        Catch ex As Exception
            _workbook.AddError(ex)
        End Try
        Return _workbook
    End Function

    ''' <summary>
    ''' Uses the Microsoft.Win32 dialog for one existing file; ShowDialog returns a nullable
    ''' Boolean, and False or no result gives an error instead of a FileInfo.
    ''' </summary>
    Public Function MapExcelSource() As GenericResponse(Of System.IO.FileInfo)
        Dim _result As New GenericResponse(Of System.IO.FileInfo)
        Dim _ofd As New Microsoft.Win32.OpenFileDialog
        _ofd.Filter = "Excel |*.xls;*.xlsx;*.xlsm|All Files|*.*"
        _ofd.Multiselect = False
        _ofd.CheckFileExists = True
        If _ofd.ShowDialog Then
            _result.Data = New System.IO.FileInfo(_ofd.FileName)
        Else
            _result.AddError("No file selected")
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Each call starts a new Excel application instance and opens the path in it. Any exception is
    ''' swallowed, leaving an empty list for the caller to treat as failure.
    ''' </summary>
    Private Function OpenWorkbooks(ByVal input As Microsoft_Excel_ConnectorInput) As List(Of Microsoft.Office.Interop.Excel.Workbook)
        Dim _workbooks As New List(Of Microsoft.Office.Interop.Excel.Workbook)
        Try
            Dim _xlBook As Microsoft.Office.Interop.Excel.Workbook

            Dim _xlApplication As New Microsoft.Office.Interop.Excel.Application
            Dim _path As String = input.Excel_Path
            If _path = Nothing Then
                Dim mresult = MapExcelSource()
                If mresult.HasErrors Then
                    Return _workbooks
                Else
                    _path = mresult.Data.FullName
                End If
            End If
            If _path = Nothing Then
                Return _workbooks
            End If
            ' The input's read-only, ignore-read-only-recommended and notify flags fill the
            ' ReadOnly, IgnoreReadOnlyRecommended and Notify positions of Workbooks.Open.
            _xlBook = _xlApplication.Workbooks.Open(_path, 0, input.Open_Read_Only, 5, "", "", input.Ignore_ReadOnly_Recommended, Microsoft.Office.Interop.Excel.XlPlatform.xlWindows, "",
                                                   True, input.Notify_Readonly, 0, True, False, False)

            If _xlBook Is Nothing Then
                Return Nothing
            End If
            _workbooks.Add(_xlBook)
            ' The window is shown or hidden only after the workbook opened, according to
            ' Show_Excel_Application.
            _xlApplication.Visible = input.Show_Excel_Application
        Catch ex As Exception

        End Try
        Return _workbooks
    End Function

    ''' <summary>
    ''' Follows the same workbook-then-worksheet path as Set, then converts the cell's value with
    ''' Convert.ChangeType. Example: a cell holding 12.5 read as Decimal gives 12.5; an empty cell
    ''' read as Decimal makes ChangeType throw for the null value, which is returned as an error,
    ''' while read as String it gives Nothing.
    ''' </summary>
    Private Function [Get](Of DataType)(ByVal input As Microsoft_Excel_ConnectorInput) As GenericResponse(Of DataType)
        Dim _performGetResult As New GenericResponse(Of DataType)
        Try
            Dim _workbookResult As GenericResponse(Of Microsoft.Office.Interop.Excel.Workbook) = [Get](input)
            If _workbookResult.HasErrors Then
                _performGetResult.AddError(_workbookResult.Errors)
                Return _performGetResult
            Else
                Dim _worksheetResult As GenericResponse(Of Microsoft.Office.Interop.Excel.Worksheet) = [Get](input, _workbookResult.Data)

                If _worksheetResult.HasErrors Then
                    _performGetResult.AddError(_worksheetResult.Errors)
                    Return _performGetResult
                End If

                _performGetResult.Data = CType(Convert.ChangeType(CType(_worksheetResult.Data.Cells(input.Excel_Cell_Row_Index, input.Excel_Cell_Column_Index), Microsoft.Office.Interop.Excel.Range).Value( _
                                            Missing.Value), GetType(DataType)), DataType)
            End If


        Catch ex As Exception
            _performGetResult.AddError(ex)
        End Try
        Return _performGetResult
    End Function


#End Region


#Region "Get worksheet"
    ''' <summary>
    ''' Name matching uses case-sensitive String.Contains: with Excel_Sheet_Name "Data", sheets
    ''' "Data_1" and "MyData" match but "data" does not. First and last follow the order of
    ''' workbook.Sheets; a sheet that cannot be cast to Worksheet throws and is returned as an
    ''' error.
    ''' </summary>
    Private Function [Get](ByVal input As Microsoft_Excel_ConnectorInput, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As GenericResponse(Of Microsoft.Office.Interop.Excel.Worksheet)
        Dim _worksheet As New GenericResponse(Of Microsoft.Office.Interop.Excel.Worksheet)
        Try
            Select Case input.Excel_Sheet
                Case Microsoft_Excel_ConnectorInput.EnumObjectSelector.First_Containing_Name
                    _worksheet.Data = (From s As Microsoft.Office.Interop.Excel.Worksheet In workbook.Sheets Where Not String.IsNullOrEmpty(s.Name) AndAlso s.Name.Contains(input.Excel_Sheet_Name)).FirstOrDefault
                Case Microsoft_Excel_ConnectorInput.EnumObjectSelector.First_Found
                    _worksheet.Data = (From s As Microsoft.Office.Interop.Excel.Worksheet In workbook.Sheets).FirstOrDefault
                Case Microsoft_Excel_ConnectorInput.EnumObjectSelector.Last_Containing_Name
                    _worksheet.Data = (From s As Microsoft.Office.Interop.Excel.Worksheet In workbook.Sheets Where Not String.IsNullOrEmpty(s.Name) AndAlso s.Name.Contains(input.Excel_Sheet_Name)).LastOrDefault
                Case Microsoft_Excel_ConnectorInput.EnumObjectSelector.Last_Found
                    _worksheet.Data = (From s As Microsoft.Office.Interop.Excel.Worksheet In workbook.Sheets).LastOrDefault
            End Select
            ' A selector value not handled above, or no match, leaves Data as Nothing and gives
            ' this error.
            If _worksheet.Data Is Nothing Then
                _worksheet.AddError("No worksheet was found")
            End If
        Catch ex As Exception
            _worksheet.AddError(ex)
        End Try
        Return _worksheet
    End Function
#End Region


#Region "Arrange utility values display"
    ''' <summary>
    ''' Adds the three values as key-value pairs only in the command prompt editor context; any
    ''' other context leaves output untouched.
    ''' </summary>
    Private Sub Arrange_utility_values_Display(ByVal input As Microsoft_Excel_ConnectorInput,
                                               ByVal output As Addin.StrategyUtilityOutput)
        If input.PropertyExtensionContext <> Addin.InputBase.EnumPropertyExtensionContext.CommandPromptEditor Then Exit Sub
        output.Add(New StrategyUtilityItemKeyValuePair("Output_Value", input.Output_Value))
        output.Add(New StrategyUtilityItemKeyValuePair("Value_1", input.Value_1))
        output.Add(New StrategyUtilityItemKeyValuePair("Value_2", input.Value_2))
    End Sub
#End Region
End Class
