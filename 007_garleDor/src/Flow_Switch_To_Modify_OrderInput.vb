''' <summary>
''' Holds the inputs for the modify-order flow switch: mode, target, the account or symbol value,
''' and the sharing level and key. It also tells the form which fields to show. Mode and
''' Modify_Target are display triggers. For them, GetDataFormDisplayRules shows Account or Symbol
''' only in set mode for the matching target, and hides both in modify mode. GetSessionKeyName gives
''' the name that the utility prefixes with its GUID.
''' </summary>
<Serializable()> _
Public NotInheritable Class Flow_Switch_To_Modify_OrderInput
    Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    ''' <summary>
    ''' Unset, Mode is 0, which is Set_Global_Variable, and Modify_Target is Account.
    ''' </summary>
    <Attributes.FormDisplayTrigger()>
    Public Property Mode As EnumMode


    <Attributes.FormDisplayTrigger()>
    Public Property Modify_Target As EnumOrderTargets

    <Attributes.DisplayAsAccountList()>
    Public Property Account As String

    Public Overrides Property Symbol As String

    ''' <summary>
    ''' An unset Level is 0, which is Shared_At_Order_Root_Level.
    ''' </summary>
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the level at which information is shared.")>
    Public Property Level As EnumLevel

    Const defKey = "My Key"

    Private _Key As String = defKey

    <ComponentModel.DataAnnotations.Display(Description:="Specifies the 'Name' in which information is shared. Only alphanumeric 'Key' names are valid. No special characters")>
    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            ' In VB an empty string also equals Nothing, so both restore "My Key"; a key of only
            ' spaces is kept.
            If value = Nothing Then
                value = defKey
            End If
            _Key = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reports no extension-value support, while the list below still returns one default item.
    ''' </summary>
    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return False
    End Function

    Public Overrides Function GetPropertyExtensionOutputValueList() As List(Of Addin.PropertyExtensionOutputValueItem)
        Dim ret As New List(Of Addin.PropertyExtensionOutputValueItem)
        ret.Add(New Addin.PropertyExtensionOutputValueItem)

        Return ret
    End Function

    Public Overrides Function GetIconName(A As Addin.AddinClassInfo) As String
        ' The mode's number picks the icon, for example Modify_Order gives
        ' "Addin_Flow_Switch_To_Modify_Order_1.png".
        return $"Addin_Flow_Switch_To_Modify_Order_{CInt(Mode).ToString}.png"
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim ret As New Rules.DataFormDisplayRule
        Dim propertyList As New List(Of String)
        Dim hideProperty As New List(Of String)

        Select Case PropertyName
            Case NameOf(Mode)
                Select Case Mode
                    Case EnumMode.Set_Global_Variable
                        ' Inside this case the Mode test is always true, so each flag is true only
                        ' for the field that matches Modify_Target.
                        ret.AddToogleType(NameOf(Symbol), (Mode = Flow_Switch_To_Modify_OrderInput.EnumMode.Set_Global_Variable AndAlso Modify_Target = EnumOrderTargets.Symbol))
                        ret.AddToogleType(NameOf(Account), (Mode = Flow_Switch_To_Modify_OrderInput.EnumMode.Set_Global_Variable AndAlso Modify_Target = EnumOrderTargets.Account))
                    Case EnumMode.Modify_Order
                        ' Modify mode takes its value from the session, so neither value field is
                        ' offered.
                        hideProperty.Add(NameOf(Account))
                        hideProperty.Add(NameOf(Symbol))
                        ret.HideProperties.AddRange(hideProperty)
                End Select
            Case NameOf(Modify_Target)
                ' When the target changes, the same flags are recomputed, so in modify mode both
                ' are false.
                ret.AddToogleType(NameOf(Flow_Switch_To_Modify_OrderInput.Symbol), (Mode = Flow_Switch_To_Modify_OrderInput.EnumMode.Set_Global_Variable AndAlso Modify_Target = EnumOrderTargets.Symbol))
                ret.AddToogleType(NameOf(Flow_Switch_To_Modify_OrderInput.Account), (Mode = Flow_Switch_To_Modify_OrderInput.EnumMode.Set_Global_Variable AndAlso Modify_Target = EnumOrderTargets.Account))
        End Select


        Return ret
    End Function

    ''' <summary>
    ''' Returns the Value of the first key-value item whose Key equals Output_Value_Key. If there is
    ''' no such item, reading Value on Nothing throws, and the Catch records that as an error.
    ''' </summary>
    Public Overrides Function GetPropertyExtensionOutputValue(e As Interfaces.IPropertyExtensionOutputValueInputType, o As Addin.OutputTechnicalBase) As Response.GenericResponse(Of Double)
        Dim ret As New Response.GenericResponse(Of Double)
        Dim x As Addin.StrategyUtilityOutput = CType(o, Addin.StrategyUtilityOutput)

        Try
            ' Errors already in the output are passed on instead of a value.
            If x.Errors.HasErrors Then
                ret.Errors.AddRange(x.Errors)
            Else
                ret.Data = CType(x.Items.FirstOrDefault(Function(g) TypeOf (g) Is Addin.StrategyUtilityItemKeyValuePair AndAlso
                                            CType(g, Addin.StrategyUtilityItemKeyValuePair).Key = e.Output_Value_Key), Addin.StrategyUtilityItemKeyValuePair).Value
            End If
        Catch ex As Exception
            ret.AddError(ex)
        End Try



        Return ret
    End Function

    ''' <summary>
    ''' These explicit numbers appear in the icon file names.
    ''' </summary>
    Public Enum EnumMode
        Set_Global_Variable = 0
        Modify_Order = 1
    End Enum

    Public Enum EnumOrderTargets
        Account
        Symbol
    End Enum

    Public Enum EnumLevel
        Shared_At_Order_Level = 1
        Shared_At_Order_Root_Level = 0

    End Enum


    ''' <summary>
    ''' Bar interval and time span are hidden from the form.
    ''' </summary>
    <Attributes.HideFormMemberAttribute()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <Attributes.HideFormMemberAttribute()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' No checks beyond the base class, which GetData relies on before touching the session.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

    ''' <summary>
    ''' Only spaces are replaced, for example "My Key" becomes "My_Key".
    ''' </summary>
    Public Function GetSessionKeyName() As String
        Return Me.Key.Replace(" ", "_")
    End Function
End Class
