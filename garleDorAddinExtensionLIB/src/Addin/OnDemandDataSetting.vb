Namespace Addin

    ''' <summary>
    ''' A saved on-demand data set-up: the provider's catalogue entry and its input.
    ''' </summary>
    <Serializable()> Public Class OnDemandDataSetting : Inherits ScannerSetting
    End Class

End Namespace
