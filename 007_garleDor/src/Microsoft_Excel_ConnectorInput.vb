' Holds the settings for an add-in step that either reads and compares, or writes, one Excel cell
' chosen by a workbook key, a sheet selector and row and column indexes. Mode drives most
' behaviour: GetDataFormDisplayRules shows or hides the comparison fields and Output_Value from
' Mode, the operator and the output value type, and GetIconName builds the icon file name from it.
' GetPropertyExtensionOutputValueList offers the Output_Value, Value_1 and Value_2 keys, and
' GetPropertyExtensionOutputValue finds the matching key-value item in a finished output and
' returns it as a Double.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.Rules

<Serializable()>
Public NotInheritable Class Microsoft_Excel_ConnectorInput
    Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Shared by Excel_App and Excel_Sheet, so both targets are picked with the same four choices.
    ''' </summary>
    Public Enum EnumObjectSelector
        First_Found
        First_Containing_Name
        Last_Found
        Last_Containing_Name
    End Enum


    Public Enum enumOutputValueType
        Custom_Value
        Current_DateTime_Stamp
    End Enum

    Public Enum When_Excel_Sheet_DisconnectsType
        Do_Nothing
        Attempt_To_Reload_File
    End Enum

    Public Enum EnumMode
        ''' <summary>
        ''' Represents the reading or checking mode. it will check, then trigger a strategy based on the operator, value1 and value2 settings.
        ''' </summary>
        ''' <remarks></remarks>
        Reading

        ''' <summary>
        ''' Represents the Writing mode which will write a specified value into a cell address based on a key
        ''' </summary>
        ''' <remarks></remarks>
        Writing

    End Enum
    Public Enum EnumMicrosoftExcelDataTypes
        DECIMAL_Type
        STRING_Type
        BOOLEAN_Type
        DateTime_Type
    End Enum

    <Attributes.FormSeparatorAttribute(Title:="Settings")>
    <Display(Description:="Represents path to excel file. If this value is not set you'll be prompted to select a file.")>
    Public Property Excel_Path As String

    <Display(Description:="Specifies excel application to show or hide.")>
    Public Property Show_Excel_Application As Boolean


    ''' <summary>
    ''' The default is not empty, so the file-path fallback described here only applies once the
    ''' user clears this value.
    ''' </summary>
    <Display(Description:="Used to uniquely identify the targeted file. It is highly suggest you use one to represent a single instance of an excel workbook. If not set the file path will be used.")>
    Public Property My_Unique_File_Key As String = "My Excel File 1"
    Property When_Excel_Sheet_Disconnects As When_Excel_Sheet_DisconnectsType

    <Display(Description:="Specifies excel file to open as READ-ONLY")>
    Public Property Open_Read_Only As Boolean

    <Display(Description:="Notifies user of read-only flag. Suggested value is false.")>
    Public Property Notify_Readonly As Boolean

    <Display(Description:="Ignores read only notification message if true.")>
    Public Property Ignore_ReadOnly_Recommended As Boolean = True

    ''' <summary>
    ''' Hidden from the form, yet still a display trigger, so changing it still asks for display
    ''' rules.
    ''' </summary>
    <Attributes.HideFormMemberAttribute>
    <Attributes.FormDisplayTrigger>
    Public Property Excel_App As EnumObjectSelector
    <Attributes.HideFormMemberAttribute>
    Public Property Excel_App_Name As String

    <Attributes.FormSeparatorAttribute(Title:="Targets")>
    <Attributes.FormDisplayTrigger>
    Public Property Excel_Sheet As EnumObjectSelector
    Public Property Excel_Sheet_Name As String
    ''' <summary>
    ''' Column and row both default to 1, so a new input points at row 1, column 1.
    ''' </summary>
    Public Property Excel_Cell_Column_Index As Long = 1
    Public Property Excel_Cell_Row_Index As Long = 1
    Public Property Target_Data_Type As EnumMicrosoftExcelDataTypes

    <Attributes.FormSeparatorAttribute>
    <Attributes.FormDisplayTrigger>
    <Display(Description:="Specifies the reading or writing mode. Reading - Reads value based on Key, Writing - Writes value based on Key, Module - specifies a block of strategies that can only be called from a 'Jump To Module' type ")>
    Public Property Mode As EnumMode

    <Display(Description:="Specifies the flow switch to initialize the value using 'Value 1' if the key doesn't exist.")>
    Public Property Initialize_Value As Boolean

    <Attributes.FormDisplayTrigger>
    Public Property Output_Value_Type As enumOutputValueType
    <Display(Description:="Specifies the 'Writing' mode value in which the 'Reading' mode will compare against.")>
    Public Property Output_Value As String

    ''' <summary>
    ''' Defaults to EqualTo, so Reading mode compares for equality until another operator is picked.
    ''' </summary>
    <Attributes.FormDisplayTrigger>
    Public Property [Operator] As CommonShared.EnumOperatorTypes = CommonShared.EnumOperatorTypes.EqualTo
    Public Property Value_1 As String
    Public Property Value_2 As String

    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds the three keys the same way: Key is the property name, which
    ''' GetPropertyExtensionOutputValue later matches, and Title swaps underscores for spaces, e.g.
    ''' "Value_1" becomes "Value 1". The ?. leaves Description as Nothing when no Display attribute
    ''' comes back.
    ''' </summary>
    Public Overrides Function GetPropertyExtensionOutputValueList() As List(Of Addin.PropertyExtensionOutputValueItem)
        Dim r As New List(Of Addin.PropertyExtensionOutputValueItem)

        r.Add(New Addin.PropertyExtensionOutputValueItem)
        With r.Last()
            .Title = NameOf(Output_Value).Replace("_", " ")
            .Key = NameOf(Output_Value)
            .Description = GetPropertyDisplayAttribute(Me, NameOf(Me.Output_Value))?.Description
        End With

        r.Add(New Addin.PropertyExtensionOutputValueItem)
        With r.Last()
            .Title = NameOf(Value_1).Replace("_", " ")
            .Key = NameOf(Value_1)
            .Description = GetPropertyDisplayAttribute(Me, NameOf(Me.Value_1))?.Description
        End With

        r.Add(New Addin.PropertyExtensionOutputValueItem)
        With r.Last()
            .Title = NameOf(Value_2).Replace("_", " ")
            .Key = NameOf(Value_2)
            .Description = GetPropertyDisplayAttribute(Me, NameOf(Me.Value_2))?.Description
        End With

        Return r
    End Function
    ''' <summary>
    ''' For example, Mode Writing gives "Addin_Flow_Switch_MS_EXCEL_Writing.png", so each mode needs
    ''' its own image.
    ''' </summary>
    Overrides Function GetIconName(add As Addin.AddinClassInfo) As String
        Return $"Addin_Flow_Switch_MS_EXCEL_{Mode.ToString}.png"
    End Function

    <HideFormMemberAttribute>
    Public Overrides Property Symbol As String
    ''' <summary>
    ''' Called with the name of the property that changed. Names other than Mode, Operator and
    ''' Output_Value_Type get an empty rule.
    ''' </summary>
    Shadows Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim c As New DataFormDisplayRule
        Dim hide As New List(Of String)
        Dim show As New List(Of String)

        Select Case PropertyName
            Case NameOf(Me.Mode)
                Select Case Me.Mode
                    Case EnumMode.Reading
                        ' Reading reuses the Operator branch, so switching to Reading gives the
                        ' same rule as changing the operator.
                        Return GetDataFormDisplayRules(NameOf(Me.[Operator]))


                    Case EnumMode.Writing
                        ' Writing hides the comparison fields. The toggle condition is always True
                        ' inside this case, so Output_Value is shown whatever the output value
                        ' type.
                        hide.AddRange(New String() {NameOf(Me.[Operator]), NameOf(Me.Value_1), NameOf(Me.Value_2), NameOf(Me.Initialize_Value)})
                        c.HideProperties.AddRange(hide)
                        c.AddToogleType(NameOf(Me.Output_Value), Me.Mode = EnumMode.Writing)

                    Case Else
                        'do nothing
                End Select

            Case NameOf(Me.[Operator]), NameOf(Me.Output_Value_Type)
                Select Case Me.Mode
                    Case EnumMode.Reading
                        ' In Reading these three fields are shown. Value_2 is toggled on only when
                        ' RequiresSecondValue says the chosen operator needs a second value.
                        hide.AddRange(New String() {NameOf(Me.[Operator]), NameOf(Me.Value_1), NameOf(Me.Initialize_Value)})
                        c.ShowProperties.AddRange(hide)
                        c.AddToogleType(NameOf(Me.Value_2), CommonShared.RequiresSecondValue(Me.[Operator]))

                    ' Writing adds nothing here and falls through to the Output_Value toggle
                    ' below.
                    Case EnumMode.Writing
                End Select

                ' Output_Value is shown only in Writing with Custom_Value. For example, Writing
                ' with Current_DateTime_Stamp hides it, and Reading always hides it.
                Dim isCustomValue As Boolean = Me.Output_Value_Type = enumOutputValueType.Custom_Value
                c.AddToogleType(NameOf(Me.Output_Value), Me.Mode = EnumMode.Writing AndAlso isCustomValue)

        End Select

        Return c
    End Function

    ''' <summary>
    ''' Errors already in the output are copied and returned without a lookup. If no key-value item
    ''' has the requested key, FirstOrDefault yields Nothing and reading .Value throws. A
    ''' non-numeric value makes CDbl throw. Either exception ends up in r as an error instead of
    ''' escaping.
    ''' </summary>
    Public Overrides Function GetPropertyExtensionOutputValue(e As Interfaces.IPropertyExtensionOutputValueInputType, o As Addin.OutputTechnicalBase) As Response.GenericResponse(Of Double)
        Dim r As New Response.GenericResponse(Of Double)
        ' o must be a StrategyUtilityOutput. This conversion runs before the Try, so a failure
        ' here leaves the method instead of landing in r.
        Dim out As Addin.StrategyUtilityOutput = o

        Try
            If out.Errors.HasErrors Then
                r.Errors.AddRange(out.Errors)
                Return r
            End If

            r.Data = CDbl(CType(out.Items.FirstOrDefault(Function(g As Addin.StrategyUtilityOutputItem) TypeOf g Is Addin.StrategyUtilityItemKeyValuePair AndAlso CType(g, Addin.StrategyUtilityItemKeyValuePair).Key = e.Output_Value_Key), Addin.StrategyUtilityItemKeyValuePair).Value)
        Catch ex As Exception
            r.AddError(ex)
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Interval and Time_Span are hidden from the form.
    ''' </summary>
    <HideFormMemberAttribute>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMemberAttribute>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    ''' <summary>
    ''' Recomputed from GetAutoInputTitle on every read, so it follows the current settings.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property


    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds no checks of its own, so any field combination the base accepts is treated as valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid()
    End Function

End Class
