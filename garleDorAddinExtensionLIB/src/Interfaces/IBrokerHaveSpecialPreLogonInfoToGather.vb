Namespace Interfaces

    ''' <summary>
    ''' A broker that shows its own control on the log-on form before connecting.
    ''' </summary>
    Public Interface IBrokerHaveSpecialPreLogonInfoToGather

        Function GetPreLogonUI() As Windows.Controls.Control
        Function CanProceed() As Boolean
        Sub ControlAdded(b As Windows.Controls.Control)
    End Interface

End Namespace
