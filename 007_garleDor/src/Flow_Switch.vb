' Runs one flow-switch step for a strategy: it either jumps to a named module or reads or writes a
' decimal flag in an order-level session. The work happens in GetData, which takes a
' Flow_SwitchInput and returns a StrategyUtilityOutput. That output holds one boolean status item,
' any errors, and, when asked, key/value pairs. Session entries are keyed by this addin's
' UniqueGUID plus the input's key. A Writing step on an order therefore sets the value that a
' later Reading step on the same order, or on its root, compares against.
Imports garleDor.Enums
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class Flow_Switch

    Inherits StrategyUtilityBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The UniqueGUID set here also prefixes every session key built by GetSessionKeyNameFor, so
    ''' changing it orphans values already stored in sessions.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim data As New AddinClassInfo With {
                    .Title = "[i] Flow Switch",
                    .Description = "Used to control strategy flow using input and output parameters."
            }

            With data
                .UniqueGUID = "D2A82D52-A9D0-4326-B11F-8793584A5BDD"
                .AddinType = AddinClassInfo.EnumAddinType.Flow_Switch
                .Version = 1

                .Released = New DateTime(2016, 7, 3)
            End With

            Return data
        End Get
    End Property

    ''' <summary>
    ''' Jump modes return first, before input validation. Other modes then resolve a session from
    ''' Level and act on Mode. Module mode (20) matches no case in the final Select, so it returns
    ''' the initial False status with no error.
    ''' </summary>
    Public Function GetData(e As Flow_SwitchInput) As StrategyUtilityOutput
        Dim outp As New StrategyUtilityOutput

        ' Jump modes hand the input to GotoModule, which presumably locates the target by
        ' IsModuleMatch. Plain Jump_To_Module reports True whatever the jump returned, while the
        ' forwarding mode passes the module's errors back instead.
        If e.Mode = Flow_SwitchInput.EnumMode.Jump_To_Module OrElse e.Mode = Flow_SwitchInput.EnumMode.Jump_To_Module_And_Forward_Results Then


            Dim resp As Abstracts.MarketConditionStatus = e.garleDor.Data.GotoModule(e)

            Select Case e.Mode
                Case Flow_SwitchInput.EnumMode.Jump_To_Module
                    outp.Add(New StrategyUtilityItemStatus(True))

                Case Flow_SwitchInput.EnumMode.Jump_To_Module_And_Forward_Results

                    If resp.Errors.HasErrors Then
                        outp.Errors.AddRange(resp.Errors)
                    Else
                        outp.Add(New StrategyUtilityItemStatus(True))
                    End If

            End Select

            Return outp
        End If


        ' The input's own errors replace any on the output. If the input flagged itself invalid
        ' without recording an error, a generic message is added so the caller still sees a
        ' failure.
        If e.IsValid = False Then
            outp.Errors.Clear()
            outp.Errors.Add(e.Errors)
            If outp.Errors.HasErrors = False Then
                outp.Errors.Add("Check input")
            End If
            Return outp
        End If

        ' The status is added to the output before the session lookup, so its value can be changed
        ' in place by the branches below.
        Dim status As New StrategyUtilityItemStatus(False)
        outp.Add(status)


        ' With the default key "My Key", the entry is named "<UniqueGUID>_My_Key".
        Dim sk As String = GetSessionKeyNameFor(e)
        Dim session As Collections.Session = Nothing

        Select Case e.Level

            Case Flow_SwitchInput.EnumLevel.Shared_At_Order_Level

                If e.AssociatedOrderInfo IsNot Nothing AndAlso e.AssociatedOrderInfo.AssociatedOrder IsNot Nothing Then
                    session = e.AssociatedOrderInfo.AssociatedOrder.Session
                Else
                    outp.Errors.Add("Associated order doesn't exist to set session")
                    Return outp

                End If

            Case Flow_SwitchInput.EnumLevel.Shared_At_Order_Root_Level


                Dim rootOrder As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)

                If rootOrder IsNot Nothing Then
                    session = rootOrder.Session
                Else
                    outp.Errors.Add("Root order doesn't exist to set session")
                    Return outp
                End If

        End Select


        ' A Level outside the two handled values leaves session as Nothing and ends here.
        If session Is Nothing Then
            outp.Errors.Add("Session can't be set")
            outp.Items.Clear()
            Return outp
        End If

        Select Case e.Mode
            Case Flow_SwitchInput.EnumMode.Reading


                ' An empty entry is either seeded from Value_1 when Initialize_Value is set, or
                ' treated as an error. A seeded entry still goes through the comparison below,
                ' which overwrites the True status.
                If session(sk) = Nothing Then

                    If e.Initialize_Value Then
                        session(sk) = e.Value_1
                        status.Value = True
                    Else
                        outp.Errors.Add("Session has not been set to read from")
                        Return outp
                    End If

                End If


                Try
                    SetPropertyExtensionOutputValues(e, outp)


                    ' CDec on a stored value that is not a decimal throws. The Catch then clears
                    ' all items, including the pairs just added.
                    status.Value = Abstracts.CommonShared.CompareValues(CDec(session(sk)), e.Operator, e.Value_1, e.Value_2)


                    If status.Value = False Then
                        outp.Errors.Add("Value didn't meet criteria")
                    End If
                Catch ex As Exception
                    outp.Errors.Add("Session has not been set to read from : Problem " & ex.Message)
                    outp.Items.Clear()
                    Return outp

                End Try



            Case Flow_SwitchInput.EnumMode.Writing

                ' Writing stores Output_Value, the number that later Reading steps compare against
                ' Value_1 and Value_2.
                session(sk) = e.Output_Value

                SetPropertyExtensionOutputValues(e, outp)


                status.Value = True

        End Select

        Return outp
    End Function

    ''' <summary>
    ''' These pairs are added only in the Output_Value extension context, as text.
    ''' Flow_SwitchInput.GetPropertyExtensionOutputValue later finds them by the same key names.
    ''' </summary>
    Private Sub SetPropertyExtensionOutputValues(input As Flow_SwitchInput, output As StrategyUtilityOutput)

        If input.PropertyExtensionContext = InputBase.EnumPropertyExtensionContext.Output_Value Then
            output.Add(New StrategyUtilityItemKeyValuePair("Output_Value", CStr(input.Output_Value)))
            output.Add(New StrategyUtilityItemKeyValuePair("Value_1", CStr(input.Value_1)))
            output.Add(New StrategyUtilityItemKeyValuePair("Value_2", CStr(input.Value_2)))
        End If

    End Sub


    Private Function GetSessionKeyNameFor(input As Flow_SwitchInput) As String
        Return String.Concat(AddinInfo.UniqueGUID, "_", input.GetSessionKeyName)
    End Function


End Class
