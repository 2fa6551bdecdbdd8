' Holds the settings for a numeric property extension whose variable is fed by a chosen order data
' point type. It sets where the account comes from, the variable name, a C# math expression and
' optional bounds. It also drives the form so that only the account field matching the chosen
' source is toggled on. Validation adds a non-empty-expression check to the base checks.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Arguments
Imports garleDor.Attributes
Imports garleDor.Response
Imports garleDor.Interfaces
Imports garleDor.Rules
<Serializable>
Public NotInheritable Class System_Data_PointsInput
    Inherits LocalDataPropertyExtensionInputBase
    Implements IGenerateDataFormDisplayRules


#Region "Overrides"

    ''' <summary>
    ''' Only numeric target properties are accepted.
    ''' </summary>
    Public Overrides Function CanExtendProperty(ByVal p As System.Reflection.PropertyInfo) As Boolean
        Return IsANumberType(p)
    End Function

#End Region

#Region "Locals"

    ''' <summary>
    ''' Defines the account to use and limit the orders to.
    ''' </summary>
    Public Enum EnumAccountSourceType As Integer
        From_Order
        Custom_Account_ID
        Account_List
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
#Region "Account"
    ''' <summary>
    ''' Its value decides, in GetDataFormDisplayRules, which of the next two account fields is
    ''' toggled on.
    ''' </summary>
    <FormDisplayTrigger>
    <FormSeparator("Account")>
    Public Property Account_Source_Type() As EnumAccountSourceType
    Public Property Custom_Account_ID() As String
    <DisplayAsAccountList>
    Public Property Account_List As String
#End Region

#Region "Source Data 1"


    <FormSeparator("Data Point")>
    <Display(Description:="Note :Variable name is case sensitive.")>
    Public Property Data_Point_Variable_Name() As String
        Get
            Return _Data_Point_Variable_Name
        End Get
        Set(ByVal value As String)
            ' A null or empty name falls back to "X", and spaces are removed, so "my var" becomes
            ' "myvar".
            If value = vbNullString Then value = "X"


            If value.Contains(" ") Then value = value.Replace(" ", "")

            _Data_Point_Variable_Name = value
        End Set
    End Property

    Private _Data_Point_Variable_Name As String = "X"

    ''' <summary>
    ''' Selects which data point the variable in Math_Function stands for.
    ''' </summary>
    <Display(Description:="Specifies the type of data point to apply math function.")>
    Public Property Data_Point_Type As AddInOrderApplication.EnumOrderDatPointType

#End Region

#Region "Constraints"
    ''' <summary>
    ''' Each bound applies only when its Use_ flag is set.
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
            ' Produces text such as "Set 'Quantity' by math function [ X * 2 ] where 'X' = '<data
            ' point type name>'".
            Return String.Format("Set '{0}' by math function [ {1} ] where '{2}' = '{3}'",
                                 Target_Property,
                                 Math_Function,
                                 Data_Point_Variable_Name,
                                 Data_Point_Type.ToString)

        End Get
    End Property

#End Region

#Region "Math"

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
    ''' Returns true if the inputs are valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        ' The base result is ignored, and validity is read from the shared Errors collection.
        MyBase.IsValid()

        If Math_Function = vbNullString Then Errors.Add("Math Function can't be empty")
        Return Not Errors.HasErrors
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule _
        Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim result As New DataFormDisplayRule
        Dim HideIFs As New List(Of String)
        Dim LinkIfs As New List(Of String)


        ' Each account field is toggled by whether the source matches it. Account_List passes
        ' false for Custom_Account_ID and true for Account_List, while From_Order passes false for
        ' both.
        result.AddToogleType(NameOf(Custom_Account_ID), Account_Source_Type = EnumAccountSourceType.Custom_Account_ID)
        result.AddToogleType(NameOf(Account_List), Account_Source_Type = EnumAccountSourceType.Account_List)
        Return result

    End Function

End Class
