' Signal that compares current quotes of two assets and emits one signal item when a tolerance or
' trailing condition holds. GetData validates the input and fetches both quotes. It turns each
' quote into a raw price or a percentage change, optionally swaps the operands, and combines them
' with the chosen math operation before testing the result. Trailing mode keeps the previous
' result in the input's Session under "LastPCT", so successive calls on the same input depend on
' call order. AddinInfo describes the addin and the licenses it requires.
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.License
Imports System.Math

<Serializable()> Public NotInheritable Class HPConvergenceDivergenceSignal : Inherits LocalSignalBase
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' A new info object and license list are built on every read of the property.
            Dim info As New AddinClassInfo With {.Title = "[i] Hedge Pro : Converge/Diverge Signal", .Description = "Signals buy or sell when convergence and divergence tolerance levels are met by comparing two assets.",
               .UniqueGUID = "A9E3E5FD-230E-48F0-939E-07F2640CD4BC", .AddinType = AddinClassInfo.EnumAddinType.Signal, .QuickInfoURL = "http://help.vendor.example/Manual/Strategies/Signals/20_Hedge_Pro_Convergence_Divergence_Signal.htm", .Released = New Date(2015, 3, 3), .ChartType = AddinClassInfo.EnumChartType.SingleAsset}

            ' Three license entries are added, and each is configured through Licenses.Last, so
            ' each Add must come before its own setters.
            info.Licenses.Add(New garleDorLicense)
            info.Licenses.Last.LicenseScopeRange = garleDorLicense.EnumLicenseScopeRange.Addin
            info.Licenses.Last.LicenseScope = garleDorLicense.EnumLicenseScope.[Class]
            info.Licenses.Last.LicenseMinimumAccountType = CType(1, garleDorLicense.EnumLicenseAccountType)

            info.Licenses.Add(New garleDorLicense)
            info.Licenses.Last.LicenseScopeRange = garleDorLicense.EnumLicenseScopeRange.Editor
            info.Licenses.Last.LicenseScope = garleDorLicense.EnumLicenseScope.ModifySignalOptimizationOptimize
            info.Licenses.Last.LicenseMinimumAccountType = CType(3, garleDorLicense.EnumLicenseAccountType)

            info.Licenses.Add(New garleDorLicense)
            info.Licenses.Last.LicenseScopeRange = garleDorLicense.EnumLicenseScopeRange.Editor
            info.Licenses.Last.LicenseScope = garleDorLicense.EnumLicenseScope.Trading
            info.Licenses.Last.LicenseMinimumAccountType = CType(0, garleDorLicense.EnumLicenseAccountType)
            info.Licenses.Last.MemberShipDatePivot = New Date(2015, 3, 3)

            Return info
        End Get
    End Property

    Public Function GetData(ByVal e As HPConvergenceDivergenceSignalInput) As SignalOutput

        Dim o As New SignalOutput

        ' Invalid input returns at once with the input's errors and no signal data.
        If Not e.IsValid Then
            o.Errors.Clear()
            o.Errors.Add(e.Errors)
            ' Guarantees at least one error message even when validation failed without recording
            ' one.
            If Not o.Errors.HasErrors Then o.Errors.Add("Check input")
            Return o
        End If

        Dim q1 As Quote = e.garleDor.Data.Quote(e.Asset_1_Symbol)
        Dim q2 As Quote = e.garleDor.Data.Quote(e.Asset_2_Symbol)

        ' If either quote is not ready, an empty output with no data and no errors is returned,
        ' and no trailing state is updated.
        If Not (q1.IsDataReady AndAlso q2.IsDataReady) Then
            Return o
        End If

        Dim a1 As Single
        Dim a2 As Single

        ' Raw_Price falls to Case Else. The percentage modes measure each asset's chosen price
        ' against its open or previous close.
        Select Case e.Price_Source
            Case HPConvergenceDivergenceSignalInput.EnumPrice_Source.Percentage_Change_From_Open
                a1 = MarketMath.PercentageChangeNoRounding(q1.open, q1.GetPriceFromPriceType(e.Asset_1_Price_Type))
                a2 = MarketMath.PercentageChangeNoRounding(q2.open, q2.GetPriceFromPriceType(e.Asset_2_Price_Type))

            Case HPConvergenceDivergenceSignalInput.EnumPrice_Source.Percentage_Change_From_Previous_Close
                a1 = MarketMath.PercentageChangeNoRounding(q1.prevClose, q1.GetPriceFromPriceType(e.Asset_1_Price_Type))
                a2 = MarketMath.PercentageChangeNoRounding(q2.prevClose, q2.GetPriceFromPriceType(e.Asset_2_Price_Type))

            Case Else
                a1 = q1.GetPriceFromPriceType(e.Asset_1_Price_Type)
                a2 = q2.GetPriceFromPriceType(e.Asset_2_Price_Type)

        End Select

        ' Swapping a1 and a2 reverses the operand order for non-commutative operations: with a1=2,
        ' a2=4 and Divided_By, the swapped result is 4/2=2 instead of 0.5.
        Select Case e.Calculation_Style

            Case HPConvergenceDivergenceSignalInput.EnumCalcStyle.Asset_2_Math_Op_Asset_1
                Dim x As Single = a1
                a1 = a2
                a2 = x

            Case Else

        End Select

        Dim result As Single

        ' With no Case Else, a value outside these five leaves result at 0. For example, a1=2.5
        ' and a2=1.0 give 1.5 with Minus and 1.5 with Absolute_Difference, but -1.5 and 1.5 once
        ' swapped.
        Select Case e.Math_Operation
            Case HPConvergenceDivergenceSignalInput.EnumMathOp.Divided_By
                result = a1 / a2
            Case HPConvergenceDivergenceSignalInput.EnumMathOp.Minus
                result = a1 - a2
            Case HPConvergenceDivergenceSignalInput.EnumMathOp.Absolute_Difference
                result = Abs(a1 - a2)
            Case HPConvergenceDivergenceSignalInput.EnumMathOp.Multiply_By
                result = a1 * a2
            Case HPConvergenceDivergenceSignalInput.EnumMathOp.Plus
                result = a1 + a2
        End Select

        Dim c As Boolean

        Select Case e.Trigger_Style

            Case HPConvergenceDivergenceSignalInput.EnumTriggerStyle.Tolerances

                ' The result is checked against one or two range bounds using the chosen operator.
                c = CommonShared.CompareValues(result, e.Tolerance_Operator, e.Tolerance_Range_1, e.Tolerance_Range_2)

            Case HPConvergenceDivergenceSignalInput.EnumTriggerStyle.Trailing_Percentage

                Dim l As Decimal
                ' On the first call no value is stored, so no comparison is made and c stays
                ' False; that call only seeds the state.
                If Not e.Session("LastPCT") = Nothing Then
                    l = e.Session("LastPCT")
                    ' The result is compared against the previous result plus Trail_Amount: a
                    ' previous 1.2 and a trail of 0.2 test the current result against 1.4.
                    c = CommonShared.CompareValues(result, e.Tolerance_Operator, l + e.Trail_Amount)
                End If

                ' The current result is always stored, so the next call trails from this value
                ' whether or not this one triggered.
                l = result
                e.Session("LastPCT") = l

        End Select

        ' At most one item is emitted per call, stamped with the current time and the configured
        ' Signals type.
        If c Then
            o.Data.Add(New SignalOutputItem(0, Me.Now, e.Signals))
        End If

        q1 = Nothing
        q2 = Nothing

        Return o

    End Function

End Class
