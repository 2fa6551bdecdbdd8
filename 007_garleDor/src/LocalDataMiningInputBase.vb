''' <summary>
''' Serializable data-miner input that keeps Interval, Symbol and Time_Span in private fields behind
''' overridden properties, each marked with HideFormMemberAttribute. It reports every request as
''' acceptable and implements IDisposable with no cleanup beyond setting a flag.
''' </summary>
<Serializable>
Public Class LocalDataMiningInputBase
    Inherits Addin.DataMinerInput
    Implements IDisposable

#Region "Hide Data"
    Private _Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval
    Private _Symbol As String
    Private _Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    ''' <summary>
    ''' Plain field-backed override: the getter returns whatever the setter last stored, with no
    ''' validation. Symbol and Time_Span below follow the same pattern.
    ''' </summary>
    <garleDor.Attributes.HideFormMemberAttribute>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(value As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval)
            _Interval = value
        End Set
    End Property
    <garleDor.Attributes.HideFormMemberAttribute>
    Public Overrides Property Symbol As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property
    <garleDor.Attributes.HideFormMemberAttribute>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(value As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns True whatever the property values are.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
