' Turns the event-based HttpHelper into blocking calls that return a DataCompletedEventArgs. Each
' call clears the shared field v, starts a request on the wrapped helper and polls its IsBusy flag
' every millisecond. The helper raises DataStringCompleted before it clears IsBusy, so the handler
' has already stored the result in v when the loop ends. If nothing was stored, the caller gets an
' error result that carries its state. Because v is one field, an instance serves one request at a
' time.
Imports System.Threading
Imports System.Net
Public Class HttpHelperSync
    Implements IDisposable
    Sub New()
        w = New HttpHelper
    End Sub
    Private WithEvents w As HttpHelper

    Public ReadOnly Property InnerHttpHelper() As HttpHelper
        Get
            Return w
        End Get
    End Property

    Public ReadOnly Property InnerClient() As WebClient
        Get
            Return w.InnerClient
        End Get
    End Property
    ''' <summary>
    ''' Deadline for the GET methods only; the upload methods wait without a limit.
    ''' </summary>
    Public TimeOutIn As TimeSpan = TimeSpan.FromSeconds(10)
    Public Function GetStringSync(ByVal URL As Uri) As DataCompletedEventArgs
        Return GetStringSync(URL, Nothing)
    End Function
    Public Function GetStringSync(ByVal URL As Uri, ByVal state As Object) As DataCompletedEventArgs
        Return GetStringSync(URL, state, Nothing)
    End Function
    Private v As DataCompletedEventArgs
    Public Function GetStringSync(ByVal URL As Uri, ByVal state As Object, ByVal h As WebHeaderCollection) As DataCompletedEventArgs
        ' With the default 10 seconds, a call started at time T stops waiting after T plus 10
        ' seconds.
        Dim TimeEnd As Date = Now.AddTicks(TimeOutIn.Ticks)
        v = Nothing
        w.DownloadStringAsync(URL, state, h)
        While w.IsBusy
            System.Threading.Thread.Sleep(1)
            ' Past the deadline, ReleaseIsBusy cancels the request and clears IsBusy without
            ' raising completion, so the loop exits and v stays Nothing.
            If TimeEnd < Now Then
                w.ReleaseIsBusy()
            End If
        End While
        ' This happens after a timeout, or whenever the completion was never raised.
        If v Is Nothing Then
            v = CreateErroredDataCompletedEventArgs(state)
        End If
        Return v
    End Function
    Private Function CreateErroredDataCompletedEventArgs(ByVal state As Object) As DataCompletedEventArgs
        ' The error result is never marked cancelled, even when a timeout cancelled the request.
        Return New DataCompletedEventArgs(New Exception("Unknown Error"), False, state)
    End Function
    Public Function GetStringSyncUsingRequest(ByVal URL As Uri, ByVal state As Object, ByVal h As WebHeaderCollection) As DataCompletedEventArgs
        Return GetStringSyncUsingRequest(URL, state, h, False)
    End Function
    ''' <summary>
    ''' Same wait and timeout as GetStringSync; Simple drops the XML Accept header, so only the
    ''' given headers are sent.
    ''' </summary>
    Public Function GetStringSyncUsingRequest(ByVal URL As Uri, ByVal state As Object, ByVal h As WebHeaderCollection, ByVal Simple As Boolean) As DataCompletedEventArgs
        Dim TimeEnd As Date = Now.AddTicks(TimeOutIn.Ticks)
        v = Nothing
        w.DownloadStringAsyncRequest(URL, state, h, Simple)
        While w.IsBusy
            System.Threading.Thread.Sleep(1)
            If TimeEnd < Now Then
                w.ReleaseIsBusy()
            End If
        End While
        If v Is Nothing Then
            v = CreateErroredDataCompletedEventArgs(state)
        End If
        Return v
    End Function


    Public Function UploadStringSync(ByVal d As DataPostArguments) As DataCompletedEventArgs
        v = Nothing
        w.UploadStringAsync(d)
        ' The loop ends only when the helper finishes or ReleaseIsBusy is called, for instance by
        ' Dispose from another thread.
        While w.IsBusy
            System.Threading.Thread.Sleep(1)
        End While
        If v Is Nothing Then
            v = CreateErroredDataCompletedEventArgs(d.State)
        End If
        Return v
    End Function
    Public Function UploadStringSync(ByVal u As Uri, ByVal data As String, ByVal h As WebHeaderCollection) As DataCompletedEventArgs
        v = Nothing
        w.UploadStringAsync(u, data, Nothing, h)
        While w.IsBusy
            System.Threading.Thread.Sleep(1)
        End While
        If v Is Nothing Then
            ' The posted data fills the error result's UserState, while the request itself was
            ' started with a Nothing state.
            v = CreateErroredDataCompletedEventArgs(data)
        End If
        Return v
    End Function
    Public Function UploadStringSync(ByVal u As Uri, ByVal data As String) As DataCompletedEventArgs
        Return UploadStringSync(u, data, New WebHeaderCollection)
    End Function

    ''' <summary>
    ''' This handler runs on a thread-pool thread while the caller spins, and it fires before IsBusy
    ''' clears.
    ''' </summary>
    Private Sub w_DataStringCompleted(ByVal sender As Object, ByVal e As DataCompletedEventArgs) Handles w.DataStringCompleted
        v = e
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' Cancels any pending request and clears IsBusy before the helper and its
                    ' WebClient are disposed.
                    Me.w.ReleaseIsBusy()
                Catch
                End Try

                Try
                    Me.w.Dispose()

                Catch ex As Exception
                End Try
                Try
                    Me.w = Nothing
                Catch ex As Exception
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
