Imports System.Net
Imports System.ComponentModel
''' <summary>
''' Settings for one request. Unless changed, it sends and accepts XML with GET.
''' </summary>
Public Class DataArguments
    Public Header As New WebHeaderCollection
    Public State As Object
    Public Data As String
    Public ContentType As String = "application/xml"
    Public Accept As String = "application/xml"
    Public URL As Uri
    Public HttpMethod As String = "GET"
    Public UseWebclient As Boolean
End Class
Public Class DataPostArguments
    Inherits DataArguments
    Public FormVariables As New Dictionary(Of String, String)
    Public Sub New()
        MyBase.New()

        ' Set after the base constructor so it replaces the base default of GET.
        Me.HttpMethod = "POST"
    End Sub

End Class
Public Class DataCompletedEventArgs
    Inherits AsyncCompletedEventArgs
    Public Sub New(ByVal e As UploadStringCompletedEventArgs)
        MyBase.New(e.Error, e.Cancelled, e.UserState)
        Try

            ' WebClient's Result throws when the call failed or was cancelled. This check
            ' covers the error case, and the Catch covers a cancelled call.
            If e.Error Is Nothing Then
                Result = e.Result
            End If
        Catch ex As Exception
            Console.Write(ex.Message)
        End Try

    End Sub
    Public Sub New(ByVal e As DownloadStringCompletedEventArgs)
        MyBase.New(e.Error, e.Cancelled, e.UserState)
        Try

            If e.Error Is Nothing Then
                Result = e.Result
            End If
        Catch ex As Exception
            Console.Write(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a result from an exception without a WebClient event.
    ''' </summary>
    Public Sub New(ByVal e As Exception, ByVal iCancelled As Boolean, ByVal state As Object)
        MyBase.New(e, iCancelled, state)
    End Sub
    Public Result As String
    Private _e As OpenReadCompletedEventArgs
End Class
