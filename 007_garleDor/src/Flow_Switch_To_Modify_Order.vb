''' <summary>
''' Stores an account or symbol in an order's session as a global variable and later turns the
''' stored value into an order adjustment. GetData checks the input, adds a status item that starts
''' as False, and resolves the session from the associated order or its root order, according to
''' Level. It keys the value by this add-in's GUID plus the input's session key name.
''' Set_Global_Variable writes Account or Symbol according to Modify_Target. Modify_Order reads the
''' value back and emits a StrategyUtilityOrderAdjustment. A set call with the same Key and Level
''' must therefore come before a modify call, or the modify call reports that it has no value.
''' </summary>
<Serializable()> _
Public NotInheritable Class Flow_Switch_To_Modify_Order
    Inherits Addin.StrategyUtilityBase

    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get

            Dim ret As New Addin.AddinClassInfo With {
                    .Title = "[i] Flow Switch - Modify Order Using Global Variables",
                    .Description = "Used to set global variables and then modify order using previous settings."
                }
            ret.UniqueGUID = "F9BE292D-4A09-4D81-AFAA-54A361ADDB17"
            ret.AddinType = Addin.AddinClassInfo.EnumAddinType.Utility
            ret.Version = 1
            ret.Released = New Date(2016, 7, 3)
            Return ret
        End Get
    End Property

    Public Function GetData(ByVal e As Flow_Switch_To_Modify_OrderInput) As Addin.StrategyUtilityOutput
        Dim ret As New Addin.StrategyUtilityOutput

        If e.IsValid = False Then
            ret.Errors.Clear()
            ret.Errors.Add(e.Errors)

            If Not ret.Errors.HasErrors Then
                ret.Errors.Add("Check input")
            End If

            Return ret
        End If

        'Test Output
        Dim o_test As New Addin.StrategyUtilityItemStatus(False)
        ' The status item is added first, so the early returns below for a missing order or a
        ' missing value still carry it with Value False.
        ret.Add(o_test)

        Dim key As String = getKey(e)

        Dim ses As Collections.Session = Nothing

        Select Case e.Level
            Case Flow_Switch_To_Modify_OrderInput.EnumLevel.Shared_At_Order_Level
                If e.AssociatedOrderInfo IsNot Nothing AndAlso e.AssociatedOrderInfo.AssociatedOrder IsNot Nothing Then
                    ses = e.AssociatedOrderInfo.AssociatedOrder.Session
                Else
                    ret.Errors.Add("Associated order doesn't exist to set session")
                    Return ret
                End If
            Case Flow_Switch_To_Modify_OrderInput.EnumLevel.Shared_At_Order_Root_Level
                Dim o As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If o IsNot Nothing Then
                    ses = o.Session
                Else
                    ret.Errors.Add("Root order doesn't exist to set session")
                    Return ret
                End If
        End Select

        If ses Is Nothing Then
            ret.Errors.Add("Session can't be set")

            ' Only the missing-session branch removes the status item, so that result holds errors
            ' alone.
            ret.Items.Clear()
            Return ret
        End If

        Select Case e.Mode
            Case Flow_Switch_To_Modify_OrderInput.EnumMode.Set_Global_Variable
                ' Account and Symbol share one key, so setting the other target under the same Key
                ' name overwrites the earlier value.
                Select Case e.Modify_Target
                    Case Flow_Switch_To_Modify_OrderInput.EnumOrderTargets.Account
                        ses.Item(key) = e.Account
                    Case Flow_Switch_To_Modify_OrderInput.EnumOrderTargets.Symbol
                        ses.Item(key) = e.Symbol
                End Select
                o_test.Value = True
            Case Flow_Switch_To_Modify_OrderInput.EnumMode.Modify_Order
                ' A key that was never set for this session ends the call with an error.
                If ses.Item(key) = Nothing Then
                    ret.Errors.Add("No value to modify order")
                    Return ret
                Else
                    ' Only the field for the chosen target and its Apply flag are filled, using
                    ' the stored value converted with CStr.
                    Dim ord As New Addin.StrategyUtilityOrderAdjustment
                    ret.Add(ord)
                    Select Case e.Modify_Target
                        Case Flow_Switch_To_Modify_OrderInput.EnumOrderTargets.Account
                            ord.Apply_Account = True
                            ord.AccountID = CStr(ses.Item(key))
                        Case Flow_Switch_To_Modify_OrderInput.EnumOrderTargets.Symbol
                            ord.Apply_Symbol = True
                            ord.Symbol = CStr(ses.Item(key))
                    End Select
                End If
                ' The result now holds both the passing status item and the adjustment.
                o_test.Value = True
        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Keys carry this add-in's GUID, so they never collide with keys from the Buy/Sell/Hold
    ''' switch, which uses another GUID.
    ''' </summary>
    Private Function getKey(A As Flow_Switch_To_Modify_OrderInput) As String
        Return Me.AddinInfo.UniqueGUID & "_" & A.GetSessionKeyName
    End Function
End Class
