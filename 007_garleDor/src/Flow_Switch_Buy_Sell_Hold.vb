''' <summary>
''' Records a Buy, Sell or Hold directive in an order's session and later tests it, so that strategy
''' flow can branch on it. GetData checks the input and picks the session from either the associated
''' order or its root order, according to Level. It builds a key from this add-in's GUID and the
''' input's session key name. It then acts by Mode. Reading compares the stored value against
''' Value_1 and Value_2. Writing stores Output_Value. The child-strategy mode turns the child's
''' latest signal into a directive and stores it. Every result that gets past the session check
''' carries one status item whose Value says whether flow passes.
''' </summary>
<Serializable()> _
Public NotInheritable Class Flow_Switch_Buy_Sell_Hold
    Inherits Addin.StrategyUtilityBase

    ''' <summary>
    ''' A new info object is built on each get, and getKey reads UniqueGUID from it, so changing the
    ''' GUID strands any values already stored under the old key prefix.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get

            Dim ret As New Addin.AddinClassInfo With {
                    .Title = "[i] Flow Switch Helper for BUY, Sell, or Hold directives",
                    .Description = "Used to control strategy flow using input and output parameters based on Buy Sell hold directives."
                }
            ret.UniqueGUID = "AAB042FE-D2BC-4BF3-9CD8-2386728F8311"
            ret.AddinType = Addin.AddinClassInfo.EnumAddinType.Utility
            ret.Version = 1
            ret.Released = New Date(2017, 6, 16)
            Return ret
        End Get
    End Property

    Public Function GetData(ByVal e As Flow_Switch_Buy_Sell_HoldInput) As Addin.StrategyUtilityOutput
        Dim ret As New Addin.StrategyUtilityOutput
        ' Invalid input returns at once with the input's own errors, or a generic message if it
        ' gave none, and no status item is added.
        If e.IsValid = False Then
            ret.Errors.Clear()
            ret.Errors.Add(e.Errors)
            If Not ret.Errors.HasErrors Then
                ret.Errors.Add("Check input")
            End If
            Return ret
        End If

        'Test Output
        Dim o_test As New Addin.StrategyUtilityItemStatus(True)

        ' Reads and writes that use the same session key name resolve to the same slot, because
        ' the key joins the GUID and that name with an underscore.
        Dim key As String = getKey(e)

        Dim ses As Collections.Session = Nothing
        ' A Level that matches neither case leaves ses as Nothing, and the check below reports
        ' that.
        Select Case e.Level
            Case Flow_Switch_Buy_Sell_HoldInput.EnumLevel.Shared_At_Order_Level
                If e.AssociatedOrderInfo IsNot Nothing AndAlso e.AssociatedOrderInfo.AssociatedOrder IsNot Nothing Then
                    ses = e.AssociatedOrderInfo.AssociatedOrder.Session
                Else
                    ret.Errors.Add("Associated order doesn't exist to set session")
                    Return ret
                End If
            Case Flow_Switch_Buy_Sell_HoldInput.EnumLevel.Shared_At_Order_Root_Level
                Dim o As Abstracts.Order = e.garleDor.Order.GetAssociatedRootOrder(e.AssociatedOrderInfo)
                If o IsNot Nothing Then
                    ses = o.Session
                Else
                    ret.Errors.Add("Root order doesn't exist to set session")
                    Return ret
                End If
        End Select

        ' This also catches an order that exists but whose Session is Nothing.
        If ses Is Nothing Then
            ret.Errors.Add("Session can't be set")
            Return ret
        End If

        Select Case e.Mode
            Case Flow_Switch_Buy_Sell_HoldInput.EnumMode.Reading
                ' The first read of a key that was never set seeds it with Hold, so the comparison
                ' runs against Hold and that seeded value stays for later reads.
                If ses.Item(key) Is Nothing Then
                    ses.Item(key) = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Hold
                End If
                Try
                    ' The stored value and both bounds are converted with CInt, and any exception
                    ' here is reported as an unset session with its message.
                    o_test.Value = Abstracts.CommonShared.CompareValues(CInt(ses.Item(key)), e.Operator, CInt(e.Value_1), CInt(e.Value_2))
                    ' A failed comparison is not an early return: the error is recorded and the
                    ' status item is still appended, with Value False.
                    If o_test.Value = False Then
                        ret.Errors.Add("Value didn't meet criteria")
                    End If
                Catch ex As Exception

                    ret.Errors.Add("Session has not been set to read from : " & "Problem " & ex.Message)
                    Return ret
                End Try
            Case Flow_Switch_Buy_Sell_HoldInput.EnumMode.Writing
                ses.Item(key) = CInt(e.Output_Value)
                o_test.Value = True
            Case Flow_Switch_Buy_Sell_HoldInput.EnumMode.Writing_Signals_From_Child_Strategy
                ' An erroring child response falls back to Hold.
                Dim response = e.garleDor.Data.GetChildStrategyOutput(e)
                If response.Errors.HasErrors Then
                    e.Output_Value = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Hold
                Else
                    Dim SignalType_Reponse As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Hold
                    Dim isKnownOutput As Boolean = False
                    ' A SignalOutput contributes the signal of the last item in its Data list, and
                    ' a QuoteSignalOutput contributes its single item's signal.
                    If TypeOf response.Data Is Addin.SignalOutput Then
                        SignalType_Reponse = CType(response.Data, Addin.SignalOutput).Data.Last.SignalType
                        isKnownOutput = True
                    End If
                    If TypeOf response.Data Is Addin.QuoteSignalOutput Then
                        SignalType_Reponse = CType(response.Data, Addin.QuoteSignalOutput).Data.SignalType
                        isKnownOutput = True
                    End If
                    ' A response of any other type is treated as Buy.
                    If isKnownOutput = False Then
                        SignalType_Reponse = Addin.SignalOutputItem.EnumSignalType.Buy
                    End If

                    ' A signal type other than these three leaves Output_Value as it was, and that
                    ' value is stored below.
                    Select Case SignalType_Reponse
                        Case Addin.SignalOutputItem.EnumSignalType.Buy
                            e.Output_Value = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Buy
                        Case Addin.SignalOutputItem.EnumSignalType.Hold
                            e.Output_Value = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Hold
                        Case Addin.SignalOutputItem.EnumSignalType.Sell
                            e.Output_Value = Flow_Switch_Buy_Sell_HoldInput.EnumBSHTargetType.Sell
                    End Select
                End If
                ' Stored as an integer so that a later Reading can convert it back with CInt.
                ses.Item(key) = CInt(e.Output_Value)
                o_test.Value = True
        End Select

        ' This is the only status item, and it is reached only after a session was found.
        ret.Add(o_test)

        Return ret

    End Function

    Private Function getKey(A As Flow_Switch_Buy_Sell_HoldInput) As String
        Return Me.AddinInfo.UniqueGUID & "_" & A.GetSessionKeyName
    End Function
End Class
