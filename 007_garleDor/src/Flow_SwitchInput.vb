' Holds the settings for a flow-switch step: mode, sharing level, session key, comparison operator
' and values. It also drives the editing form by deciding which fields are shown for each mode. It
' is module-aware through IDirectModuleBehaviorForAddin: a Module-mode input is a jump target, and
' a jump-mode input finds it by matching keys. It also lists and reads back the three values
' Flow_Switch exports as property-extension outputs.
Imports garleDor.Addin
Imports garleDor.Enums
Imports garleDor.Data
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class Flow_SwitchInput

    Inherits StrategyUtilityInput
    Implements Interfaces.IDirectModuleBehaviorForAddin, Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Module is pinned to 20, so the two jump modes that follow are 21 and 22; Reading and Writing
    ''' stay 0 and 1.
    ''' </summary>
    Public Enum EnumMode
        Reading
        Writing
        [Module] = 20
        Jump_To_Module
        Jump_To_Module_And_Forward_Results

    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the default 0 matches neither level; the constructor sets
    ''' Shared_At_Order_Level explicitly.
    ''' </summary>
    Public Enum EnumLevel
        Shared_At_Order_Level = 1
        Shared_At_Order_Root_Level
    End Enum


    Public Sub New()
        MyBase.New()
        Level = EnumLevel.Shared_At_Order_Level
        _Key = defKey
        Output_Value = 1
        [Operator] = 4
        Value_1 = 1
        Value_2 = 0
    End Sub

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the reading or writing mode. Reading - Reads value based on Key, Writing - Writes value based on Key, Module - specifies a block of strategies that can only be called from a 'Jump To Module' type ")>
    <FormDisplayTrigger>
    Public Property Mode As EnumMode

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the level at which information is shared.")>
    Public Property Level As EnumLevel
    ''' <summary>
    ''' Specifies the flow switch to initialize the value using 'Value 1' if the key doesn't exist.
    ''' </summary>
    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the flow switch to initialize the value using 'Value 1' if the key doesn't exist.")>
    Public Property Initialize_Value As Boolean
    Private Const defKey As String = "My Key"
    Private _Key As String

    ''' <summary>
    ''' VB string equality treats an empty string as equal to Nothing, so both "" and Nothing fall
    ''' back to "My Key". The key is therefore never empty.
    ''' </summary>
    Public Property Key As String
        Set(value As String)
            If value = Nothing Then value = defKey
            _Key = value
        End Set
        Get
            Return _Key
        End Get
    End Property

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the 'Writing' mode value in which the 'Reading' mode will compare against.")>
    Public Property Output_Value As Decimal
    ''' <summary>
    ''' Specifies whether the value of the Object is less than, greater than, equal to or greater than of equal to the value 1
    ''' </summary>
    ''' <value>Operator</value>
    <FormDisplayTrigger>
    Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes
    Public Property Value_1 As Decimal
    Public Property Value_2 As Decimal

    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The three keys must stay identical to the names Flow_Switch uses for its key/value pairs, or
    ''' lookups by Output_Value_Key find nothing. The ?. leaves Description as Nothing when no
    ''' display attribute comes back.
    ''' </summary>
    Public Overrides Function GetPropertyExtensionOutputValueList() As List(Of PropertyExtensionOutputValueItem)
        Dim list = New List(Of PropertyExtensionOutputValueItem)


        list.Add(New PropertyExtensionOutputValueItem)
        With list.Last
            .Title = "Output_Value".Replace("_", " ")
            .Key = "Output_Value"
            .Description = GetPropertyDisplayAttribute(Me, "Output_Value")?.Description
        End With


        list.Add(New PropertyExtensionOutputValueItem)
        With list.Last
            .Title = "Value_1".Replace("_", " ")
            .Key = "Value_1"
            .Description = GetPropertyDisplayAttribute(Me, "Value_1")?.Description
        End With

        list.Add(New PropertyExtensionOutputValueItem)
        With list.Last
            .Title = "Value_2".Replace("_", " ")
            .Key = "Value_2"
            .Description = GetPropertyDisplayAttribute(Me, "Value_2")?.Description
        End With

        Return list
    End Function

    ''' <summary>
    ''' Both jump modes share one icon. For example, Jump_To_Module_And_Forward_Results yields
    ''' "Addin_Flow_Switch_Jump_To_Module.png", and Module yields "Addin_Flow_Switch_Module.png".
    ''' </summary>
    Public Overrides Function GetIconName(AddinInfo As AddinClassInfo) As String
        Dim iconMode As EnumMode = Me.Mode
        If iconMode = EnumMode.Jump_To_Module_And_Forward_Results Then
            iconMode = EnumMode.Jump_To_Module
        End If

        Return String.Format("Addin_Flow_Switch_{0}.png", iconMode.ToString)
    End Function

    <HideFormMemberAttribute()>
    Public Overrides Property Symbol As String
    ''' <summary>
    ''' Rules depend on which trigger property changed. A Mode change in Reading reuses the Operator
    ''' rules, so both paths give the same visible fields for reading.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim data As New Rules.DataFormDisplayRule

        Dim hideproperties As New List(Of String)
        Dim showproperties As New List(Of String)


        Select Case PropertyName
            Case "Mode"
                Select Case Mode
                    Case Flow_SwitchInput.EnumMode.Writing
                        hideproperties.AddRange({"Operator", "Value_1", "Value_2", "Initialize_Value"})
                        data.HideProperties.AddRange(hideproperties)

                        ' The toggle flag is Mode = Writing, which is always True inside this
                        ' case.
                        data.AddToogleType("Output_Value", Mode = Flow_SwitchInput.EnumMode.Writing)

                    Case Flow_SwitchInput.EnumMode.Reading
                        data = GetDataFormDisplayRules("Operator")

                    Case Flow_SwitchInput.EnumMode.Jump_To_Module, Flow_SwitchInput.EnumMode.Jump_To_Module_And_Forward_Results, Flow_SwitchInput.EnumMode.Module
                        hideproperties.AddRange({"Operator", "Value_1", "Value_2", "Initialize_Value", "Output_Value"})
                        data.HideProperties.AddRange(hideproperties)

                End Select

            Case "Operator"
                Select Case Me.Mode
                    Case Flow_SwitchInput.EnumMode.Reading
                        ' Although the list is named hideproperties, in Reading it feeds
                        ' ShowProperties. Value_2 is toggled separately, only for operators that
                        ' RequiresSecondValue says need a second bound.
                        hideproperties.AddRange({"Operator", "Value_1", "Initialize_Value"})
                        data.ShowProperties.AddRange(hideproperties)
                        data.AddToogleType("Value_2", Abstracts.CommonShared.RequiresSecondValue(Me.Operator))
                End Select

                ' This runs for any mode once Operator changes, with the flag False unless Mode is
                ' Writing.
                data.AddToogleType("Output_Value", Mode = Flow_SwitchInput.EnumMode.Writing)

        End Select


        Return data
    End Function

    ''' <summary>
    ''' Errors from the step are forwarded unchanged. Otherwise the first key/value pair whose key
    ''' equals Output_Value_Key supplies the value. If no pair matches, reading Value on Nothing
    ''' throws, and the Catch turns that into an error on the response.
    ''' </summary>
    Public Overrides Function GetPropertyExtensionOutputValue(ByVal e As Interfaces.IPropertyExtensionOutputValueInputType, o As Addin.OutputTechnicalBase) As Response.GenericResponse(Of Double)
        Dim resp As New Response.GenericResponse(Of Double)

        Dim outputVal = CType(o, StrategyUtilityOutput)

        Try
            If outputVal.Errors.HasErrors Then
                resp.Errors.AddRange(outputVal.Errors)
            Else

                resp.Data = CType(outputVal.Items.FirstOrDefault(Function(g) TypeOf g Is StrategyUtilityItemKeyValuePair AndAlso CType(g, StrategyUtilityItemKeyValuePair).Key = e.Output_Value_Key), StrategyUtilityItemKeyValuePair).Value


            End If

        Catch ex As Exception
            resp.AddError(ex)
        End Try


        Return resp
    End Function

    <HideFormMemberAttribute()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval


    <HideFormMemberAttribute()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid()
    End Function

    ''' <summary>
    ''' Spaces become underscores, so "My Key" becomes "My_Key"; Flow_Switch appends this to its
    ''' GUID prefix.
    ''' </summary>
    Public Function GetSessionKeyName() As String Implements Interfaces.IDirectModuleBehaviorForAddin.GetSessionKeyName
        Return Key.Replace(" ", "_")
    End Function

    Public Function IsModuleTarget() As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleTarget
        Return Me.Mode = EnumMode.Module
    End Function

    ''' <summary>
    ''' Called with a candidate input e. This matches only when e's key equals this key and e is
    ''' itself in Module mode. DirectCast throws if e does not implement the interface.
    ''' </summary>
    Public Function IsModuleMatch(e As InputBase) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatch
        Return DirectCast(e, Interfaces.IDirectModuleBehaviorForAddin).IsModuleMatchByKey(Me.Key) AndAlso DirectCast(e, Interfaces.IDirectModuleBehaviorForAddin).IsModuleTarget
    End Function

    Public Function IsModuleMatchByKey(iKey As String) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatchByKey
        Return Abstracts.CommonShared.StringEquals(Me.Key, iKey)
    End Function
End Class
