' Holds the settings for an option-type signal: which option type to target, the signal to emit
' when that type's conditions are met, and the signal to emit when neither call nor put conditions
' hold. Symbol is marked non-bindable, and SubTitle summarises the three choices after the symbol.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin

<Serializable()>
Public NotInheritable Class OptionTypeDetectorInput
    Inherits QuoteSignalInput

    Public Enum EnumCallPutType
        [Call]
        Put
        Neither
    End Enum
    <Display(Description:="Specifies the type of option type to target.")> Public Property When_Option_is As EnumCallPutType

    <Display(Description:="Specifies the type of signal to emit when CALL or PUT conditions are met.")> Public Property Signal_Type As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Buy

    <Display(Description:="Specifies the type of signal to emit when neither CALL or PUT conditions are met.")> Public Property When_Option_is_Neither As SignalOutputItem.EnumSignalType = SignalOutputItem.EnumSignalType.Neither

    <ComponentModel.Bindable(False)> Public Overrides Property Symbol As String

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Each letter tags one setting: o is the targeted option type, s the signal for a
            ' match, and n the fallback signal.
            Return Symbol & " " & $"o({DataHelper.EnumToTitle(When_Option_is)}) s({DataHelper.EnumToTitle(Signal_Type)}) n({DataHelper.EnumToTitle(When_Option_is_Neither)})"

        End Get
    End Property
End Class
