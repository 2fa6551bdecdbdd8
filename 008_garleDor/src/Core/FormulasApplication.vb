Imports System.Globalization
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Response
Imports garleDor.Scripting

Namespace Core
    ''' <summary>
    ''' Evaluates market-condition formulas by collecting one numeric value per formula item from
    ''' its addin, then compiling and running those values and the formula as a generated VB.NET
    ''' script.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FormulasApplication
        Inherits BaseApplication

        Public Sub New(m As MasterApplication)
            MyBase.New(m)
        End Sub

        ''' <summary>
        ''' Asks the addin for data and keeps the last point of the first series as a Double; a null
        ''' result, no series or an empty first series each give an error instead of a value.
        ''' </summary>
        Friend Function GetFormulasValueOutput(AddinSolution, Input) As FormulasValueOutput
            Dim oOutput As TechnicalOutput = AddinSolution.GetData(Input)
            Dim res As New FormulasValueOutput
            If oOutput Is Nothing OrElse oOutput.Data.Count = 0 Then
                res.Errors.Add("No data returned from addin.")
                Return res
            End If
            ' LastOrDefault yields Nothing for an empty series, which the next check turns into an
            ' error.
            Dim itm = oOutput.Data(0).Data.LastOrDefault
            If itm Is Nothing Then
                res.Errors.Add("No data returned from addin.")
                Return res
            End If
            res.Value = Convert.ToDouble(itm.Value)
            Return res
        End Function

        ''' <summary>
        ''' Items are processed in order, and the first error stops the loop, so later addins are
        ''' not loaded or queried; the script is only built when every item produced a value.
        ''' </summary>
        Friend Function ToScript(f As MarketConditionFormula, OrderQuote As Quote, e As MarketConditonRequestArgument) As Script
            Dim res As New Script
            Dim Variables As New Dictionary(Of String, Double)
            Dim sa = Master.Applications.Strategy
            For Each it In f.Items
                If it.AddinSolution Is Nothing Then it.AddinSolution = sa.LoadAddin(it.Addin)
                Dim Output As FormulasValueOutput
                sa.LoadAddinInputObject(it.Input, OrderQuote, e)

                Output = Me.GetFormulasValueOutput(it.AddinSolution, it.Input)
                If Output.Errors.HasErrors Then
                    res.Errors.Add(Output.Errors)
                    Exit For
                End If
                Try
                    ' A duplicate variable name makes Dictionary.Add throw, and an input that is
                    ' not an InputIndicatorBase makes CType throw; both end up as an error.
                    Variables.Add(CType(it.Input, InputIndicatorBase)._Formula_Variable, Output.Value)
                Catch ex As Exception
                    res.Errors.Add("Formula variable could not be added: " & ex.Message)
                    Exit For
                End Try
            Next
            If res.Errors.HasErrors Then
                Return res
            End If
            Dim p1 As String = Nothing
            Dim p2 As String = Nothing
            p1 &= "Public NotInheritable Class garleDorScript" & vbCrLf
            p1 &= "Public Shared Function RunScript() As Double" & vbCrLf
            p1 &= "XXX" & vbCrLf
            p1 &= "End Function" & vbCrLf
            p1 &= "End Class" & vbCrLf
            For Each it In Variables
                ' Invariant culture keeps the decimal point a period, so a variable rsi with value
                ' 70.25 becomes "Dim rsi as Double = 70.25" in any locale.
                p2 &= String.Format(CultureInfo.InvariantCulture, "Dim {0} as Double = {1}", it.Key, it.Value) & vbCrLf
            Next
            p2 &= vbCrLf
            ' The formula text is inserted verbatim, so it must be a VB expression over the
            ' declared variable names; "rsi / 2" becomes "return ( rsi / 2 )".
            p2 &= String.Format("return ( {0} )", f.Formula) & vbCrLf
            res.CodeType = Script.EnumScriptingCodeType.vb_net
            p1 = p1.Replace("XXX", p2)
            res.Code = p1
            res.IsValid()
            Return res
        End Function

        ''' <summary>
        ''' A status that comes back with no errors means the formula was valid, its script ran, and
        ''' its result passed the condition's numeric comparison.
        ''' </summary>
        Friend Function GetConditionResult(c As MarketCondition, OrderQuote As Quote, e As MarketConditonRequestArgument) As MarketConditionStatus
            Dim res As New MarketConditionStatus

            Dim F = c.Formula
            If F.IsValid = False Then
                res.Errors.Add(F.Errors)
                Return res
            End If

            Dim OutputScript = Me.ToScript(F, OrderQuote, e)
            If OutputScript.Errors.HasErrors Then
                res.Errors.Add(OutputScript.Errors)
                Return res
            End If

            Try
                Dim r = ScriptingApplication.RunScript(OutputScript)

                If r.Errors.Any Then
                    res.Errors.Add("Formula has errors.")
                    res.Errors.Add(r.Errors)
                    Return res
                End If

                ' CDec throws OverflowException for a Double outside Decimal range, and the Catch
                ' below reports it.
                If c.CompareNumbers(CDec(CDbl(r.Data))) = False Then
                    res.Errors.Add("Formula comparison was not valid.")
                    Return res
                End If

            Catch ex As Exception
                res.Errors.Add("Formula has errors.")
                res.Errors.Add(ex)
                Return res
            End Try

            Return res
        End Function

    End Class

End Namespace
