' Turns the option type of the input symbol's quote into a signal. GetData first checks the input
' and returns its errors if it is invalid. Otherwise it reads the quote's option type and compares
' it with the chosen call or put side. A match emits the configured signal type. Anything else
' emits the type set for the neither case.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Enums
Imports garleDor.Collections
Imports garleDor.Addin

<Serializable>
Public NotInheritable Class OptionTypeDetector
    Inherits QuoteSignalBase

    Private _AddinClassInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            If _AddinClassInfo Is Nothing Then
                _AddinClassInfo = New AddinClassInfo
                With _AddinClassInfo
                    .Title = "[i] Option Type Detector"
                    .Description = "Detects if an option is a PUT or CALL."
                    .UniqueGUID = "4DE4AC5B-108A-4EA9-9EF1-178F47D6544C"
                    .AddinType = AddinClassInfo.EnumAddinType.QuoteSignal
                    .Released = New DateTime(2016, 4, 25)
                    .Version = "1.0.0.0"
                    .QuickInfoURL = "http://www.tradinghelp.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/_Quote_Signals/20_Option_Type_Detector.htm"
                End With
            End If
            Return _AddinClassInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns a Condition signal with errors when the input is invalid; otherwise SignalType is
    ''' always one of the two signal types supplied by the input.
    ''' </summary>
    Public Function GetData(ByVal e As OptionTypeDetectorInput) As QuoteSignalOutput

        Dim OutputData As QuoteSignalOutput = New QuoteSignalOutput

        With OutputData.Data
            .SignalType = SignalOutputItem.EnumSignalType.Condition
        End With

        If e.IsValid = False Then
            OutputData.Errors.Clear()
            ' The input's own errors replace any existing entries; if there are none, a generic
            ' message is added, so a rejected input always reports at least one error.
            OutputData.Errors.Add(CType(e.Errors, List(Of ErrorsItems)))
            If OutputData.Errors.HasErrors = False Then
                OutputData.Errors.Add("Check input")
            End If
            Return OutputData
        End If

        With e.garleDor.Data.Quote(e.Symbol)

            ' Starts from the neither value, so a quote that is neither CALL nor PUT keeps it; so
            ' does a side mismatch. For example, a PUT quote with When_Option_is set to Call keeps
            ' the neither value.
            Dim ControlType As SignalOutputItem.EnumSignalType = e.When_Option_is_Neither

            Select Case .OptionType
                Case OptionChainBase.EnumchainType.CALL
                    If e.When_Option_is = OptionTypeDetectorInput.EnumCallPutType.Call Then
                        ControlType = e.Signal_Type
                    End If
                Case OptionChainBase.EnumchainType.PUT
                    If e.When_Option_is = OptionTypeDetectorInput.EnumCallPutType.Put Then
                        ControlType = e.Signal_Type
                    End If
            End Select

            OutputData.Data.SignalType = ControlType

        End With

        Return OutputData

    End Function

End Class
