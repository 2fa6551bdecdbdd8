' Settings for a signal that tells whether an option is a call or a put. They set the option type
' to watch for, the signal to emit when that type is found, and the signal to emit when neither
' type is found. The subtitle shows the base class's symbol.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin

<Serializable>
Public NotInheritable Class OptionTypeDetectorInput
    Inherits QuoteSignalInput

    Enum EnumCallPutType

        [Call]

        Put

    End Enum

    Public Sub New()
        MyBase.New()
    End Sub

    <Display(Description:="Specifies the signal type emit when Option Put or Call status is detected.")>
    Public Property Signal_Type As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Bullish

    ''' <summary>
    ''' Picks Call or Put as the option type that counts as detected; Call by default.
    ''' </summary>
    <Display(Description:="Specifies the signal type emit when Option Put or Call status is 'NOT detected.")>
    Public Property When_Option_is As EnumCallPutType = EnumCallPutType.Call

    <Display(Description:="Specifies the signal type emit when Option status 'NOT detected.")>
    Public Property When_Option_is_Neither As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Neutral

    Public Overrides Property Symbol As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.Symbol
        End Get
    End Property

End Class

