''' <summary>
''' Provides a shared decimal counter that strategies can increment and test inside an order
''' session. Flow_Switch_CounterInput carries the form settings and their display rules.
''' Flow_Switch_Counter.GetData validates them and picks the session of the associated order or its
''' root order according to Level. It then either increments the stored value (Writing) or compares
''' it with Operator, Value_1 and Value_2 (Reading). Writers and readers meet on the same entry only
''' when Level and Key agree, because GetKeyName builds the entry name from the add-in's unique
''' identifier plus the normalised Key.
''' </summary>
<Serializable>
Public NotInheritable Class Flow_Switch_CounterInput
    Inherits garleDor.Addin.StrategyUtilityInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    Enum EnumMode
        Reading
        Writing
    End Enum

    Enum EnumLevel
        Shared_At_Order_Level = 1
        Shared_At_Order_Root_Level = 2
    End Enum

    <ComponentModel.DataAnnotations.Display(Description:="Specifies the reading or writing mode.")>
    <Attributes.FormDisplayTrigger>
    Public Property Mode As EnumMode
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the level at which information is shared.")>
    Public Property Level As EnumLevel = EnumLevel.Shared_At_Order_Level

    Private _Key As String = "My Key"
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the 'Name' in which information is shared. Only alphanumeric 'Key' names are valid. No special characters")>
    Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            ' Nothing and the empty string both compare equal to Nothing here, so either one
            ' resets Key to "My Key".
            If value = Nothing Then value = "My Key"
            _Key = value
        End Set
    End Property

    ''' <summary>
    ''' In Writing mode this value seeds the counter only when the session has no entry yet; GetData
    ''' then overwrites it with the incremented count.
    ''' </summary>
    <ComponentModel.DataAnnotations.Display(Name:="Counter Starting Value", Description:="Specifies the 'Writing' mode value in which the 'Reading' mode will compare against.")>
    Public Property Output_Value As Decimal
    <ComponentModel.DataAnnotations.Display(Description:="Specifies the value the counter will increment by.")>
    Public Property Counter_Increment As Decimal = 1

    <Attributes.FormDisplayTrigger>
    Public Property [Operator] As Abstracts.CommonShared.EnumOperatorTypes = Abstracts.CommonShared.EnumOperatorTypes.Equal
    Public Property Value_1 As Decimal
    Public Property Value_2 As Decimal

    Public Overrides Function GetIconName(a As Addin.AddinClassInfo) As String
        Select Case Me.Mode
            Case EnumMode.Reading
                Return "Addin_Flow_Switch_Reading_BSH.png"
            Case EnumMode.Writing
                Return "Addin_Flow_Switch_Writing_BSH.png"
            Case Else
                Return ""
        End Select
    End Function

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Symbol As String

    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rule As New Rules.DataFormDisplayRule
        Dim HideList As New List(Of String)
        Dim ShowList As New List(Of String)
        Select Case PropertyName
            Case "Mode"
                ' Writing hides the comparison fields and toggles the seed and increment fields
                ' with True. Reading takes the Operator rule instead.
                Select Case Me.Mode
                    Case EnumMode.Writing
                        HideList.AddRange({"Operator", "Value_1", "Value_2"})
                        rule.HideProperties.AddRange(HideList)
                        rule.AddToogleType("Output_Value", Me.Mode = EnumMode.Writing)
                        rule.AddToogleType("Counter_Increment", Me.Mode = EnumMode.Writing)
                    Case Else
                        rule = Me.GetDataFormDisplayRules("Operator")
                End Select
            Case "Operator"
                Select Case Me.Mode
                    Case EnumMode.Reading
                        HideList.AddRange({"Operator", "Value_1"})
                        rule.ShowProperties.AddRange(HideList)
                        ' Value_2 is offered only when the operator needs a second bound.
                        rule.AddToogleType("Value_2", Abstracts.CommonShared.RequiresSecondValue(Me.[Operator]))

                End Select
                ' These toggles run for both modes and pass False in Reading, so the writer-only
                ' fields are toggled off there.
                rule.AddToogleType("Output_Value", Me.Mode = EnumMode.Writing)
                rule.AddToogleType("Counter_Increment", Me.Mode = EnumMode.Writing)

        End Select
        Return rule
    End Function

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

#Region "GUI specific"
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property
#End Region


    Public Overrides Function IsSafeRequest() As Boolean
        'Return False to display an overlay mask in order to warn about critical changes i.e. changing an ESL script
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

    Public Function GetSessionKeyName() As String
        ' Spaces become underscores; GetKeyName then adds the add-in identifier as a prefix.
        Return Me.Key.Replace(" ", "_")
    End Function


End Class

<Serializable>
Public NotInheritable Class Flow_Switch_Counter
    Inherits garleDor.Addin.StrategyUtilityBase

#Region "Component"
#Region "Component Designer"

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {
                    .Title = "[i] Flow Switch Counter",
                    .UniqueGUID = "FCCD56A3-8946-4473-BCC9-5B71F16CF7E9",
                    .Description = "Used to control strategy flow using input and output parameters based on counter.",
                    .AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy_Utility,
                    .Version = 1,
                    .Released = #6/16/2017#
             }
        End Get
    End Property

#End Region


#End Region

    Public Overloads Function GetData(e As Flow_Switch_CounterInput) As garleDor.Addin.StrategyUtilityOutput
        Dim output As New garleDor.Addin.StrategyUtilityOutput
        ' Invalid input returns no status item, only errors. The fallback message means an invalid
        ' result always carries at least one error.
        If Not e.IsValid Then
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then output.Errors.Add("Check input")
            Return output
        End If


        Dim out As New garleDor.Addin.StrategyUtilityItemStatus(True)
        Dim sKey As String = GetKeyName(e)
        Dim s As Collections.Session = Nothing
        ' The session is the shared store. Order level uses the associated order's own session.
        ' Root level uses the session of the root order found from AssociatedOrderInfo. Both paths
        ' return early with a specific error when the order is missing.
        Select Case e.Level
            Case Flow_Switch_CounterInput.EnumLevel.Shared_At_Order_Level
                If (Not e.AssociatedOrderInfo Is Nothing AndAlso Not e.AssociatedOrderInfo.AssociatedOrder Is Nothing) Then
                    s = e.AssociatedOrderInfo.AssociatedOrder.Session
                Else
                    output.Errors.Add("Associated order doesn't exist to set session")
                    Return output
                End If
            Case Flow_Switch_CounterInput.EnumLevel.Shared_At_Order_Root_Level
                Dim oRoot As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If Not oRoot Is Nothing Then
                    s = oRoot.Session
                Else
                    output.Errors.Add("Root order doesn't exist to set session")
                    Return output
                End If
            ' Any other Level leaves s as Nothing, and the check below turns that into an error.
            Case Else
        End Select
        If (s Is Nothing) Then
            output.Errors.Add("Session can't be set")
            Return output
        End If
        Select Case e.Mode
            Case Flow_Switch_CounterInput.EnumMode.Reading
                ' A missing entry is seeded with "0". A read before any write therefore compares
                ' against zero, and the seeded entry stays in the session afterwards.
                If s.Item(sKey, Nothing) = Nothing Then s.Item(sKey, Nothing) = "0"
                Try
                    ' Convert.ToDecimal throws if the stored value is not numeric. The Catch
                    ' reports that as an error and returns without a status item.
                    out.Value = Abstracts.CommonShared.CompareValues(Convert.ToDecimal(s.Item(sKey, Nothing)), e.Operator, e.Value_1, e.Value_2)
                    ' A failed comparison still adds the status item, with Value False, alongside
                    ' the error message.
                    If (Not out.Value) Then output.Errors.Add("Value didn't meet criteria")

                Catch ex As Exception
                    output.Errors.Add($"Session has not been set to read from : Problem {ex.Message}")
                    Return output
                End Try
            Case Flow_Switch_CounterInput.EnumMode.Writing
                ' Only the first write seeds the entry; later writes ignore Output_Value and
                ' continue from the stored count.
                If s.Item(sKey, Nothing) Is Nothing Then s.Item(sKey, Nothing) = e.Output_Value
                ' For example, a stored "3" with Counter_Increment 1 gives 4, which is written
                ' back. A first write starts from the seeded Output_Value.
                e.Output_Value = s.Item(sKey, Nothing)
                ' With Output_Value 5 and Counter_Increment 1, the first call stores 6, not 5.
                ' e.Output_Value serves as the working variable and is left holding the new count.
                e.Output_Value += e.Counter_Increment
                s.Item(sKey, Nothing) = e.Output_Value
                out.Value = True
        End Select
        output.Add(out)
        Return output

    End Function

    Private Function GetKeyName(e As Flow_Switch_CounterInput) As String
        ' The identifier prefix keeps this counter's entries apart from entries stored in the same
        ' session under the same Key without that prefix.
        Return $"{Me.AddinInfo.UniqueGUID}_{e.GetSessionKeyName}"
    End Function

End Class
