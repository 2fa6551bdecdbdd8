' Holds a broker's identifier, which defaults to the text "0", and a flag for whether that broker
' supports charts.
Namespace Brokers
Public NotInheritable Class BrokerInfo
    Public Property ID As String = CStr(0)
    Public Property SupportsCharts As Boolean
End Class
End Namespace
