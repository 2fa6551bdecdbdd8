' Defines add-ins that supply values to other strategies' properties. The price-level add-in
' passes work to its input's own GetData and turns any exception into an error entry. Two
' property-extension pairs each join an input class with an add-in class. The input class handles
' the form list, validation and the single child strategy to read from. The add-in's GetData
' validates that input and then asks the host data service for the child's output. The numeric
' pair puts the child's value into a C# expression, runs it and optionally bounds the result,
' while the signal pair copies the child's signal onto an enum property, using a configured signal
' when the lookup reports errors.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Attributes
Imports garleDor.Response
Imports garleDor.Interfaces
Imports garleDor.Rules
Imports garleDor.Scripting

''' <summary>
''' Price-level add-in whose computation lives entirely in its input type.
''' </summary>
<Serializable>
Public NotInheritable Class Price_Level_Swing_Point_Solutions
    Inherits LocalPriceLevelBase

    ''' <summary>
    ''' Builds a new metadata object on every read, registering the add-in as price-level data for
    ''' price and technical charts.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Dim result As New AddinClassInfo
            With result
                .Title = "[i] Price Level From Signals"
                .Description = "Provides prices level data based on signal data."
                .UniqueGUID = "26CCF984-EB1D-45F5-AE92-CFC9364A9187"
                .AddinType = AddinClassInfo.EnumAddinType.Price_Level_Data
                .Released = New Date(2018, 05, 18)
                .ChartType = AddinClassInfo.EnumChartType.Price_and_Technical
            End With
            Return result
        End Get
    End Property

    ''' <summary>
    ''' On success the input's own output replaces the one created here. Only when GetData throws is
    ''' the fresh output returned, holding the single "Errors." message.
    ''' </summary>
    Public Function GetData(ByVal e As Price_Level_Swing_Point_Solutions_Input) As PriceLevelOutput
        Dim result As New PriceLevelOutput
        Try
            result = e.GetData
        Catch ex As Exception
            result.Errors.Add("Errors. " & ex.Message)
        End Try
        Return result
    End Function

End Class

''' <summary>
''' Settings for the numeric property extension: which child output key to read, the variable name
''' standing for it, the C# math expression and optional bounds.
''' </summary>
<Serializable>
Public NotInheritable Class Addin_Output_ValuesInput
    Inherits LocalDataPropertyExtensionInputBase
    Implements ICreateCustomDataFormList
    Implements IGenerateDataFormDisplayRules
    Implements IPropertyExtensionOutputValueInputType

#Region "Overrides"


    ''' <summary>
    ''' Supplies dropdown choices only for Output_Value_Key, and any other property name gets an
    ''' empty list. Choices come from the first child strategy in the editor context as key and
    ''' title pairs.
    ''' </summary>
    Public Overrides Function GetCustomDataFormList(ByVal PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList

        Dim result As New List(Of KeyValuePair(Of String, String))

        Select Case PropertyName
            Case NameOf(Output_Value_Key)
                Dim Context As AddinEditorContext = GetAddinEditorContext()
                ' Without a usable child, the list holds one guidance entry whose key is the
                ' message and whose value is -1 converted to the string "-1".
                If Context.Current.Items.Count = 0 Then
                    result.Add(New KeyValuePair(Of String, String)("Please Add strategy to list outputs", -1))
                    Return result
                End If
                If Context.Current.Items.First.Input Is Nothing Then
                    result.Add(New KeyValuePair(Of String, String)("Strategy input is invalid.", -1))
                    Return result
                End If

                ' Only the first child is read, in line with Validate requiring exactly one child.
                Dim c As List(Of PropertyExtensionOutputValueItem) = Context.Current.Items.First.Input.GetPropertyExtensionOutputValueList()
                For Each item As PropertyExtensionOutputValueItem In c

                    result.Add(New KeyValuePair(Of String, String)(item.Key, item.Title))
                Next

        End Select

        Return result

    End Function

    ''' <summary>
    ''' Only numeric targets are accepted, because GetData produces a Decimal.
    ''' </summary>
    Public Overrides Function CanExtendProperty(ByVal p As System.Reflection.PropertyInfo) As Boolean
        Return IsANumberType(p)
    End Function

#End Region


#Region "Locals"

    ''' <summary>
    ''' Defines the account to use and limit the orders to.
    ''' </summary>
    Public Enum EnumAccountSourceType
        From_Order
        Custom
    End Enum


#End Region

#Region "Properties"
    ''' <summary>
    ''' The default expression returns the data point unchanged.
    ''' </summary>
    Public Sub New()

        ' Default value
        Me.Math_Function = "X * 1"
    End Sub

#Region "Source Data 1"


    <Display(Description:="Note :Variable name is case sensitive.")>
    <FormSeparator("Data Point")>
    Public Property Data_Point_Variable_Name() As String
        Get
            Return _Data_Point_Variable_Name
        End Get
        Set(ByVal value As String)
            ' A null or empty name falls back to "X". Spaces are removed so the name can be found
            ' by plain text replacement in the expression, for example "my var" becomes "myvar".
            If value = vbNullString Then value = "X"


            If value.Contains(" ") Then value = value.Replace(" ", "")

            _Data_Point_Variable_Name = value
        End Set
    End Property

    Private _Data_Point_Variable_Name As String = "X"
    ''' <summary>
    ''' Output key of the child strategy, normally picked from the list built by
    ''' GetCustomDataFormList.
    ''' </summary>
    Public Property Output_Value_Key As String Implements IPropertyExtensionOutputValueInputType.Output_Value_Key

#End Region

#Region "Constraints"
    ''' <summary>
    ''' Each bound is applied only when its matching Use_ flag is true.
    ''' </summary>
    <FormSeparator("Constraints")>
    Public Property Use_Upper_Constraint() As Boolean
    Public Property Upper_Constraint() As Decimal
    Public Property Use_Lower_Constraint() As Boolean
    Public Property Lower_Constraint() As Decimal
#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the formated sub-title for in the tree.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' Produces text such as "Set 'Quantity' by math function [ X * 2 ] where 'X' =
            ' 'Close'".
            Return String.Format("Set '{0}' by math function [ {1} ] where '{2}' = '{3}'",
                                 Target_Property,
                                 Math_Function,
                                 Data_Point_Variable_Name,
                                 Output_Value_Key)

        End Get
    End Property

#End Region

#Region "Math"

    ''' <summary>
    ''' C# expression text, and the data point variable inside it is replaced textually before
    ''' execution.
    ''' </summary>
    <Display(Description:="Example 'X * 15'. Note :Variable name and function is case sensitive.")>
    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.CodeEditorCSharp)>
    <FormSeparator("Math")>
    Public Property Math_Function() As String

#End Region

#End Region

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Checks run in order. A child lacking output-value support clears any earlier message, so two
    ''' children with an unsupported first one report only the support error. The nested-child check
    ''' runs only when nothing has been recorded yet and exactly one child exists.
    ''' </summary>
    Public Overrides Function Validate(s As MarketCondition) As Errors
        Dim result As New Errors
        If s.Items.Count <> 1 OrElse Not s.Items.First.IsEnabled Then
            result.Add("Property extension must contain one enabled child strategy that supports output values.")
        End If
        If s.Items.Count > 0 AndAlso s.Items.First.Input IsNot Nothing AndAlso Not s.Items.First.Input.SupportsPropertyExtensionOutputValuefeatures() Then
            result.Clear()
            result.Add("The child strategy doesn't support property extension output value features.")
        End If
        If Not result.HasErrors AndAlso s.Items.Count = 1 AndAlso s.Items.First.Items.Count > 0 Then
            result.Add("The child strategy can not contain any child strategies.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns true if the inputs are valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        ' The base return value is ignored, and validity is read from the shared Errors collection
        ' that the base call and the checks below both fill.
        MyBase.IsValid()

        If Math_Function = vbNullString Then Errors.Add("Math Function can't be empty.")
        If Output_Value_Key = vbNullString Then Errors.Add("Output Value Key can't be empty.")
        Return Not Errors.HasErrors
    End Function

    ''' <summary>
    ''' Returns a rule with no entries, so this input hides or links no form fields.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule _
        Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New DataFormDisplayRule
        Dim HideIFs As New List(Of String)
        Dim LinkIfs As New List(Of String)

        Return result

    End Function

End Class

''' <summary>
''' Property extension that computes a numeric property value from a child strategy's output value.
''' </summary>
<Serializable>
Public NotInheritable Class Addin_Output_Values_Property_Extension
    Inherits LocalDataPropertyExtensionBase

#Region "OVERRIDES"

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim result As New AddinClassInfo
            With result
                .Title = "[i] Adjust Property Using Child Strategy's Output"
                .Description = "Uses child strategy's data points and math operations to adjust a property value."
                .UniqueGUID = "4FD59DDF-675D-4C00-9952-187B3FC8AF9F"
                .AddinType = AddinClassInfo.EnumAddinType.Property_Extension
                .Released = New Date(2017, 06, 20)
            End With
            Return result
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Validates the input, fetches the child's value, evaluates the expression with that value and
    ''' bounds the result. Every failure ends as errors on the output rather than an exception.
    ''' </summary>
    Public Function GetData(ByVal e As Addin_Output_ValuesInput) As PropertyExtensionOutput

        Dim result As New PropertyExtensionOutput
        If Not e.IsValid Then
            result.Errors.Add(e.Errors)
            ' Ensures a failed validation still reports something when IsValid left no message.
            If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
            Return result
        End If

        Try

            Dim ResponseValue As GenericResponse(Of Double) = e.garleDor.Data.GetPropertyExtensionOutputValue(e)
            If ResponseValue.Errors.Any Then
                result.Errors.Add(ResponseValue.Errors)
                Return result
            End If

            Dim MC As New ScriptMC

            MC.CodeType = ScriptBase.EnumScriptingCodeType.CSharp

            ' With "X * 15", variable X and a value of 2.5, the code becomes "return 2.5 * 15;".
            ' The "R" format with the invariant culture keeps full precision and a '.' decimal
            ' separator. "return" and ";" are removed from the expression so that the statement is
            ' wrapped exactly once, and the case-sensitive replacement changes every occurrence of
            ' the name.
            MC.Code = "return " & e.Math_Function.Replace(e.Data_Point_Variable_Name, ResponseValue.Data.ToString("R", System.Globalization.CultureInfo.InvariantCulture)).Replace("return", vbNullString).Replace(";", vbNullString) & ";"
            Dim MCR As ScriptBase = ScriptingHelper.GetConditionResultToAddInConnectionMCS(MC, e)
            If MCR.Errors.Any Then
                result.Errors.Add(MCR.Errors)
                Return result
            End If

            ' A return value that cannot convert to Decimal throws here and is caught below.
            Dim MathResult As Decimal = CDec(MCR.ReturnValue)
            ' The upper bound is applied before the lower bound, each only when enabled.
            If e.Use_Upper_Constraint Then MathResult = DataHelper.ConstrainUpper(MathResult, e.Upper_Constraint)
            If e.Use_Lower_Constraint Then MathResult = DataHelper.ConstrainLower(MathResult, e.Lower_Constraint)
            result.Data = New PropertyExtensionOutputItem(MathResult)

        Catch ex As Exception
            ' Exceptions from the data service, the script or the conversion become output errors.
            result.Errors.Add(ex)
        End Try

        Return result
    End Function


End Class


''' <summary>
''' Settings for the signal property extension, which maps a child signal strategy's signal onto a
''' property of the signal enum type.
''' </summary>
<Serializable>
Public NotInheritable Class Change_Property_By_SignalInput
    Inherits LocalDataPropertyExtensionInputBase
    Implements ICreateCustomDataFormList
    Implements IGenerateDataFormDisplayRules
    Implements IPropertyExtensionOutputValueInputType


#Region "Overrides"


    ''' <summary>
    ''' Builds the list from the target property's enum names for any PropertyName. Each entry has
    ''' the integer value as a string key and the name with underscores turned into spaces as
    ''' display text, so a member A_B appears as "A B".
    ''' </summary>
    Public Overrides Function GetCustomDataFormList(ByVal PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim data As String
        Dim value As String
        ' CanExtendProperty ensures this type is the signal enum.
        Dim EnumType As Type = Target_PropertyInfo.PropertyType
        [Enum].GetNames(EnumType).ToList.ForEach(Sub(et)
                                                     data = et
                                                     data = data.Replace("_", " ")
                                                     Try
                                                         value = CInt(System.Enum.Parse(EnumType, et, True))
                                                     Catch
                                                     End Try
                                                     result.Add(New KeyValuePair(Of String, String)(value, data))
                                                 End Sub)
        Return result
    End Function

    ''' <summary>
    ''' Only properties of the signal type can be extended.
    ''' </summary>
    Public Overrides Function CanExtendProperty(ByVal p As System.Reflection.PropertyInfo) As Boolean
        Return p.PropertyType = GetType(SignalOutputItem.EnumSignalType)
    End Function
#End Region

#Region "Locals"


#End Region


#Region "Properties"
    ''' <summary>
    ''' Neutral is the default signal used when the child's signal cannot be read.
    ''' </summary>
    Public Sub New()
        Me.If_Error_Signal = SignalOutputItem.EnumSignalType.Neutral
    End Sub
    Public Property If_Error_Signal As SignalOutputItem.EnumSignalType
    Public Overloads Property Output_Value_Key As String Implements IPropertyExtensionOutputValueInputType.Output_Value_Key

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the formated sub-title for in the tree.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle() As String
        Get
            ' The subtitle comes from the base class's automatic title.
            Return GetAutoInputTitle()

        End Get
    End Property

#End Region


    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Follows the same order as the numeric input, but the single enabled child must also be a
    ''' Signal condition.
    ''' </summary>
    Public Overrides Function Validate(s As MarketCondition) As Errors
        Dim result As New Errors
        If s.Items.Count <> 1 OrElse Not s.Items.First.IsEnabled OrElse s.Items.First.ConditionType <> MarketCondition.EnumConditionTypes.Signal Then
            result.Add("Property extension must contain one enabled child signal strategy.")
        End If
        If s.Items.Count > 0 AndAlso s.Items.First.Input IsNot Nothing AndAlso Not s.Items.First.Input.SupportsPropertyExtensionOutputValuefeatures() Then
            result.Clear()
            result.Add("The child strategy doesn't support property extension output value features.")
        End If
        If Not result.HasErrors AndAlso s.Items.Count = 1 AndAlso s.Items.First.Items.Count > 0 Then
            result.Add("The child strategy can not contain any child strategies.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns true if the inputs are valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        ' Only base checks apply here, and validity is read from the shared Errors collection.
        MyBase.IsValid()
        Return Not Errors.HasErrors
    End Function

    ''' <summary>
    ''' Returns a rule with no entries.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule _
        Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New DataFormDisplayRule
        Dim HideIFs As New List(Of String)
        Dim LinkIfs As New List(Of String)

        Return result

    End Function

End Class


''' <summary>
''' Property extension that sets an enum signal property from the child strategy's signal.
''' </summary>
<Serializable>
Public NotInheritable Class Change_Property_By_Signal_Property_Extension
    Inherits LocalDataPropertyExtensionBase

#Region "OVERRIDES"

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim result As New AddinClassInfo
            With result
                .Title = "[i] Adjust Property Using Signals"
                .Description = "Uses child strategy's signals to map and adjust target value. Target property must be typeof EnumSignalType"
                .UniqueGUID = "D3A6B77D-7587-40DB-8E8A-E6DA68CC51B8"
                .AddinType = AddinClassInfo.EnumAddinType.Property_Extension
                .Released = New Date(2018, 01, 15)
            End With
            Return result
        End Get
    End Property

#End Region


    ''' <summary>
    ''' A lookup that reports errors does not fail the output. The If_Error_Signal value is used
    ''' instead, and only thrown exceptions become errors.
    ''' </summary>
    Public Function GetData(ByVal e As Change_Property_By_SignalInput) As PropertyExtensionOutput

        Dim result As New PropertyExtensionOutput
        If Not e.IsValid Then
            result.Errors.Add(e.Errors)
            If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
            Return result
        End If

        Try

            Dim ResponseValue As GenericResponse(Of SignalOutputItem.EnumSignalType) = e.garleDor.Data.GetPropertyExtensionOutputSignal(e)
            If ResponseValue.Errors.Any Then

                result.Data = New PropertyExtensionOutputItem(e.If_Error_Signal)
            Else
                result.Data = New PropertyExtensionOutputItem(ResponseValue.Data)

            End If

        Catch ex As Exception
            result.Errors.Add(ex)
        End Try
        Return result
    End Function


End Class
