Namespace Interfaces

    ''' <summary>
    ''' An input that chooses which signal type it reports.
    ''' </summary>
    Public Interface IAddinInputSignals

        Property Signals As Addin.SignalOutputItem.EnumSignalType
    End Interface

End Namespace
