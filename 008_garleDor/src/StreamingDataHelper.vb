#Region " Imports "

Imports System.Net.Http
Imports System.Reactive.Linq
Imports System.Reactive

#End Region 'Imports

''' <summary>
''' Reads one long-lived HTTP response and raises OnStreamDataReady once per message, where a
''' message ends with EndingStreamDelimiter.
''' </summary>
Public NotInheritable Class StreamingDataHelper
   Implements IDisposable

#Region " Private Fields "
   Private _Client As HttpClient
   Private _IsSubscribed As Boolean
   Public Event OnStreamDataReady(ByVal e As String)
#End Region 'Private Fields

#Region " Public Constructor "
   Public Sub New()
      'the basic streaming data terminates with following tag
      Me.EndingStreamDelimiter = "</data>"
   End Sub
#End Region 'Public Constructor

#Region " Public Properties "

   Friend Property QuoteStreamingURl As String

   Friend Property EndingStreamDelimiter As String

   'Haders for api request
   Private _Headers As Net.WebHeaderCollection
   Friend ReadOnly Property Headers As Net.WebHeaderCollection
      Get
         If _Headers Is Nothing Then _Headers = New Net.WebHeaderCollection
         Return _Headers
      End Get
   End Property

#End Region 'Public Properties

#Region " Public Methods "
   ''' <summary>
   ''' Handler exceptions are swallowed so a failing subscriber cannot stop the read loop that
   ''' raises this event.
   ''' </summary>
   Private Sub OnOnStreamDataReady(ByVal data As String)
      Try
         RaiseEvent OnStreamDataReady(data)
      Catch ex As Exception
         ' | « Ignore Exception. | ->
      End Try
   End Sub

   'being to pull streaming data from the client
   Public Property IsBusy As Boolean
   ''' <summary>
   ''' The client and its headers are set up only on the first call, so headers added later are
   ''' not sent until the client is rebuilt after Dispose.
   ''' </summary>
   Public Sub BeginStream()

      If Me._Client Is Nothing Then
         'setup a new instance of th HttpCleint
         Me._Client = New HttpClient

         If Me.Headers.Count > 0 Then
            'add the available headers
            For Each mKey As String In Me.Headers.Keys
               Me._Client.DefaultRequestHeaders.Add(mKey, Me.Headers(mKey))
            Next
         End If

      End If

      SubscribeToService()

   End Sub

   ''' <summary>Current Request URL</summary>
   Private _CurrentRequestUrl As String

   Private Sub SubscribeToService()
      ' A repeat call is ignored only while streaming or subscribed to the same URL; a changed
      ' QuoteStreamingURl restarts the stream.
      If (Me.IsBusy = True OrElse Me._IsSubscribed = True) AndAlso (Me._CurrentRequestUrl = Me.QuoteStreamingURl) Then Exit Sub
      Me._IsSubscribed = True
      Me.IsBusy = False
      Me._Client.CancelPendingRequests()
      Me._CurrentRequestUrl = Me.QuoteStreamingURl

      'dispose of current  subscription
      If Me._Subscription IsNot Nothing Then Me._Subscription.Dispose()

      'setup  new client for the stream
      Me._StreamObservable = Observable.FromAsync(Of IO.Stream)(Function() Me._Client.GetStreamAsync(Me.QuoteStreamingURl))

      ' FromAsync issues one GetStreamAsync per subscription and completes after the stream
      ' overload of OnNext returns, so onComplete then disconnects and nothing here reconnects
      ' by itself.
      Me._Subscription = Me._StreamObservable.Subscribe(AddressOf Me.OnNext, AddressOf OnError, AddressOf onComplete)

   End Sub
   Private _StreamObservable As IObservable(Of IO.Stream)
   Private _Subscription As IDisposable

   Private Sub OnNext()
      'dispses of the client
      Me.DisConnect()
      Me.SubscribeToService()
   End Sub

   ''' <summary>
   ''' Clears the flags and the remembered URL so the next BeginStream subscribes again; IsBusy
   ''' False also ends a running read loop after its next character.
   ''' </summary>
   Friend Sub DisConnect()


      'dispose of the client
      If Me._Client IsNot Nothing Then Me._Client.CancelPendingRequests()

      'disposes of the subsciriptionb to queue the request
      If Me._Subscription IsNot Nothing Then Me._Subscription.Dispose()


      'properly set to nulls
      Me._Subscription = Nothing

      Me._StreamObservable = Nothing
      Me._CurrentRequestUrl = Nothing
      Me.IsBusy = False
      Me._IsSubscribed = False

   End Sub

   Private Sub onComplete()
      Me.DisConnect()
   End Sub

   Private Sub OnError()

      Me.DisConnect()

   End Sub

   ''' <summary>
   ''' Reads one character at a time until the stream ends or IsBusy is cleared. Each message
   ''' keeps its delimiter, e.g. "&lt;data&gt;1&lt;/data&gt;&lt;data&gt;2&lt;/data&gt;" raises
   ''' "&lt;data&gt;1&lt;/data&gt;" then "&lt;data&gt;2&lt;/data&gt;"; trailing text without a
   ''' delimiter is dropped.
   ''' </summary>
   Private Sub OnNext(responseStream As IO.Stream)
      Dim mStreamText As String = Nothing, mReadC As Integer = -1
      'on responding to request on the next call - set flag to true to indicate streaming is active
      Me.IsBusy = True

      Try '<--CATCH ALL ERRORS

         'bind the stream to reader -then process continously
         Using mReader = New IO.StreamReader(responseStream)

            'loop through this while pulling data from the stream
            While Not (mReader.EndOfStream OrElse Not Me.IsBusy)
               Try

                  'ReadChar is very fast a process... as soon as v packets come in its processed
                  mReadC = mReader.Read()

                  'converts the ascii int to string character
                  mStreamText = mStreamText & Convert.ToChar(mReadC)

                  'if I reached end of the data text text stream which matches my coded server stream end then 
                  If mStreamText.EndsWith(EndingStreamDelimiter) Then
                     'raise the state inforamtion                        
                     Me.OnOnStreamDataReady(mStreamText) 'this now mostly containst the complete purest XML from Quote. 

                     'reset to have already raised state information for this stream described by the delimiter
                     mStreamText = Nothing 'this value will be checked for new data before raising anotehr iosb

                  End If

               Catch ex As Exception
                  ' Any read failure ends the loop, and Using still closes the reader and the
                  ' response stream.
                  Exit While
               End Try

            End While

         End Using

      Catch ex As Exception
         'handle the issue thrown by stream - if i cant do anything. 
      End Try

      'on handling the request from the last call rest flag to false to allow new streaming call  
      Me.IsBusy = False
   End Sub

#End Region 'Public Methods


#Region "IDisposable Support"

   Private disposedValue As Boolean ' To detect redundant calls

   ' This code added by Visual Basic to correctly implement the disposable pattern.
   Protected Sub Dispose(disposing As Boolean)
      ' Cleanup runs at most once; later calls find disposedValue set and do nothing.
      If Not Me.disposedValue Then
         If disposing Then
            ' calling Dispose(true) has been done from the user
            ' accordingly free the managed resources here

            'dispose of the client
            Me.DisConnect()
            If Me._Client IsNot Nothing Then Me._Client.Dispose()
            Me._Client = Nothing

         End If
      End If
      Me.disposedValue = True
   End Sub

   ' This code added by Visual Basic to correctly implement the disposable pattern.
   Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region


End Class
