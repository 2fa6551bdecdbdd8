' Stand-in for IBApi.TagValue of the broker's TWS API client (not served): one option of a request.
Public Class TagValue
    Public Property Tag As String
    Public Property Value As String
End Class
