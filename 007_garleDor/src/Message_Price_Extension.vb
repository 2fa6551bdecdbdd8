' Provides two addins that compute a new value for a parent addin's property.
' System_Data_Points_Property_Extension fetches an order data point for a chosen account,
' substitutes it into a math expression, runs that as a script and optionally bounds the Decimal
' result. Adjust_Property_By_ScriptInput holds a script and its control settings for numeric
' properties. Change_Property_By_Script loads those settings, runs the script and returns its
' result unconverted. Both GetData methods validate first, and they report script errors and
' caught exceptions through the output's Errors rather than letting them escape.
Imports garleDor.Abstracts

 
<Serializable>
Public NotInheritable Class System_Data_Points_Property_Extension
    Inherits LocalDataPropertyExtensionBase

    ''' <summary>
    ''' A new info object is built on every access rather than cached.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim n As New Addin.AddinClassInfo With {.Title = "[i] Adjust Property By System Data Points", .Description = "Uses system data points and math operations to adjust a property value."}
            n.UniqueGUID = "5E674441-4A1E-4AF8-9292-B9C045EE1F6F"
            n.AddinType = Addin.AddinClassInfo.EnumAddinType.MathematicalPropertyAdjust
            n.Released = New Date(2017, 4, 21)

            Return n
        End Get
    End Property

    Public Function GetData(e As System_Data_PointsInput) As Addin.PropertyExtensionOutput

        Dim n As New Addin.PropertyExtensionOutput

        ' The output's errors are not cleared before the input's are added; a generic message is
        ' added only when the input was invalid without reporting why.
        If Not e.IsValid Then
            n.Errors.Add(e.Errors)
            If Not n.Errors.HasErrors Then
                n.Errors.Add("Check input")
            End If
            Return n
        End If

        Try


            '---------------------------- Do custom processing here ---------------------------

            Dim strAccount As String = Nothing

            ' For a source type not listed below, strAccount stays Nothing and is passed on as
            ' such.
            Select Case e.Account_Source_Type
                Case System_Data_PointsInput.EnumAccountSourceType.Account_List
                    strAccount = e.Account_List
                Case System_Data_PointsInput.EnumAccountSourceType.Custom_Account_ID
                    strAccount = e.Custom_Account_ID
                Case System_Data_PointsInput.EnumAccountSourceType.From_Order
                    ' From_Order takes the account from the order this extension is associated
                    ' with.
                    strAccount = e.AssociatedOrderInfo.AssociatedOrder.accountID
            End Select

            Dim dpI As New garleDor.Arguments.OrderDataPointArgument
            dpI.accountID = strAccount
            dpI.Data_Point_Type = e.Data_Point_Type
            dpI.AssociatedOrder = e.AssociatedOrderInfo.AssociatedOrder

            Dim dpR = e.garleDor.Order.GetOrderDataPoint(dpI)

            ' A failed lookup returns here with the lookup's errors, before any script is built or
            ' run.
            If dpR.Errors.Any Then
                n.Errors.Add(dpR.Errors)
                Return n
            End If

            ' The data point is written with invariant culture so a decimal value always uses a
            ' period; for example, variable DP with value 1.5 turns "DP * 2" into "1.5 * 2". Any
            ' return keyword and semicolons are stripped so the wrapping below adds them exactly
            ' once.
            Dim strNewFunction As String = e.Math_Function?.Replace(e.Data_Point_Variable_Name, System.Convert.ToString(dpR.Data, System.Globalization.CultureInfo.InvariantCulture)).Replace("return", "").Replace(";", "")

#Region "Scripting Condition"
            Dim sMC As New Scripting.ScriptMC
            sMC.CodeType = Scripting.ScriptBase.EnumScriptingCodeType.garleDor_Script
            ' The expression becomes a single return statement, for example "return 1.5 * 2;", so
            ' the script yields the computed value.
            sMC.Code = "return " & strNewFunction & ";"

            ' now get the conditions
            Dim sCommandOutput = Scripting.ScriptingHelper.GetConditionResultToAddInConnectionMCS(sMC, e)

            If sCommandOutput.Errors.Any Then
                n.Errors.Add(sCommandOutput.Errors)
                Return n
            End If
#End Region

            ' CDec throws if the script returns something not convertible to Decimal, and the
            ' Catch then records it as an error.
            Dim NewPriceValue As Decimal = CDec(sCommandOutput.ReturnValue)


            ' The upper bound is applied before the lower one, each only when its flag is set.
            If e.Use_Upper_Constraint Then
                NewPriceValue = DataHelper.ConstrainUpper(NewPriceValue, e.Upper_Constraint)
            End If

            If e.Use_Lower_Constraint Then
                NewPriceValue = DataHelper.ConstrainLower(NewPriceValue, e.Lower_Constraint)
            End If


            ' set the output values
            ' make sure you check the data type.
            n.Data = New Addin.PropertyExtensionOutputItem(NewPriceValue)

            ' -----------------------------------------------------------------------------------

        Catch ex As Exception
            ' the generic exception trap
            n.Errors.Add(ex)
        End Try

        Return n

    End Function

End Class


<Serializable>
Public NotInheritable Class Adjust_Property_By_ScriptInput
    Inherits LocalDataPropertyExtensionInputBase

    Private _Script As String

    ''' <summary>
    ''' Only numeric properties can be extended by this input.
    ''' </summary>
    Public Overrides Function CanExtendProperty(p As Reflection.PropertyInfo) As Boolean
        Return IsANumberType(p)
    End Function

    <System.ComponentModel.DataAnnotations.Display(Order:=1000)>
    <Attributes.FormCustomControlAttribute(Attributes.FormCustomControlAttribute.EnumCustomControl.Scripting, "ScriptingControlStatement")>
    <Attributes.HideSettingFromAddinAutoTitleDisplay()>
    Public Property Script As String
        Get
            Return _Script
        End Get
        Set(value As String)
            ' NotifyChange is raised only when the text actually changes, so assigning the same
            ' script again sends no notification.
            If _Script <> value Then
                _Script = value
                NotifyChange("Script")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Hidden from the form; this is the statement named in the Script property's custom control
    ''' attribute, and Change_Property_By_Script parses it as XML to load the script settings.
    ''' </summary>
    <Attributes.HideSettingFromAddinAutoTitleDisplay()>
    <Attributes.HideFormMember()>
    Public Property ScriptingControlStatement As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return String.Format("Set '{0}' by script", Target_Property)
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class


<Serializable>
Public NotInheritable Class Change_Property_By_Script
    Inherits LocalDataPropertyExtensionBase

    ''' <summary>
    ''' Also rebuilt on every access.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim n As New Addin.AddinClassInfo With {.Title = "[i] Adjust Property By Script", .Description = "Grants the ability to change a parent addin's property using script."}
            n.UniqueGUID = "E5ABF7C5-22BE-48CA-B304-38C0247BFCFD"
            n.AddinType = Addin.AddinClassInfo.EnumAddinType.MathematicalPropertyAdjust
            n.Released = New Date(2017, 4, 21)

            Return n
        End Get
    End Property

    Public Function GetData(e As Adjust_Property_By_ScriptInput) As Addin.PropertyExtensionOutput

        Dim n As New Addin.PropertyExtensionOutput

        If Not e.IsValid Then
            n.Errors.Add(e.Errors)
            If Not n.Errors.HasErrors Then
                n.Errors.Add("Check input")
            End If
            Return n
        End If

        Try

            '---------------------------- Do custom processing here ---------------------------


            ' -------------------------  SCRIPTING -----------------------------


#Region "Scripting Condition"
            Dim sMC As New Scripting.ScriptMC
            ' A Nothing or malformed statement throws here and is reported through the Catch. If
            ' no "garleDor.Scripting.Script" element exists, Load receives Nothing.
            Dim xIn As Xml.Linq.XDocument = Xml.Linq.XDocument.Load(New IO.StringReader(e.ScriptingControlStatement))
            sMC.Load(xIn.Descendants("garleDor.Scripting.Script").FirstOrDefault)
            ' Code is assigned after Load, so the Script property's text is what runs, whatever
            ' code the loaded statement held.
            sMC.Code = e.Script

            ' now get the conditions
            Dim sCommandOutput = Scripting.ScriptingHelper.GetConditionResultToAddInConnectionMCS(sMC, e)

            If sCommandOutput.Errors.Any Then
                n.Errors.Add(sCommandOutput.Errors)
                Return n
            End If
#End Region

            ' The value is passed on as returned, with no Decimal conversion or bounds, so its
            ' type must suit the target property.
            Dim NewPriceValue As Object = sCommandOutput.ReturnValue


            ' set the output values
            ' make sure you check the data type.
            n.Data = New Addin.PropertyExtensionOutputItem(NewPriceValue)

            ' -----------------------------------------------------------------------------------

        Catch ex As Exception
            ' the generic exception trap
            n.Errors.Add(ex)
        End Try

        Return n

    End Function

End Class
