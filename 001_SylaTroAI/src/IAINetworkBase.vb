Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization

<Serializable()>
Public Class IAINetworkBase
   Implements IDisposable


   ''' <summary>
   ''' IAINetwork.DoWork copies this from the progress state when its training loop ends.
   ''' </summary>
   Public Property TrainingStopType As NetworkProgressState.EnumTrainingStopType = NetworkProgressState.EnumTrainingStopType.Na
   Property UniqueGUID As String 'GUID
   ''' <summary>
   ''' These timestamps default to the time the object is constructed.
   ''' </summary>
   Property Started As Date = Now
   Property LastTrained As Date = Now
   Property LastTrainedEnd As Date = Now
   Property LastError As Double = 0
   Property LastTrainingInteration As Integer = 0

   ''' <summary>
   ''' Not serialized, so RecreateThreader builds a fresh worker after deserialization; because the
   ''' field is WithEvents, assigning it rewires the Handles methods below.
   ''' </summary>
   <NonSerialized()>
   Public WithEvents Threader As New BackgroundWorker

   <OnDeserialized()>
   Private Sub RecreateThreader(ByVal context As StreamingContext)
      Threader = New BackgroundWorker
   End Sub
   ''' <summary>
   ''' Network progress State is populated in the LastTrainingState property
   ''' </summary>
   ''' <param name="e">Progress State of the training</param>
   ''' <remarks></remarks>
   <NonSerializedAttribute()>
   Public Event OnProgress(ByVal e As NetworkProgressState)

   ''' <summary>
   ''' Network progress has completed, stopped automatically or via the cancel method
   ''' </summary>
   ''' <remarks></remarks>
   <NonSerializedAttribute()>
   Public Event OnCompleted()


   <NonSerializedAttribute()>
   Public Event OnReleaseEventHandlers()

   Public Property AccountID As String = "LocalAccount"
   Public Property BrainID As String 'asset name
   Public Property Status As IAINetworkStatus.EnumStatus = IAINetworkStatus.EnumStatus.Does_Not_Exist
   ''' <summary>
   ''' Save receives this path when a training run finishes without an exception.
   ''' </summary>
   Friend Property BrainSourcePath As String

   ''' <summary>
   ''' Call to cancel training at any time. The network will be saved with the current state of training result.
   ''' </summary>
   ''' <remarks></remarks>
   Public Overridable Sub Cancel()
      ' Only requests cancellation; the training loop checks the flag after each iteration.
      If Threader.IsBusy Then Threader.CancelAsync()
   End Sub
   Public Overridable Sub Train(ByVal e As IAINetworkTrainingArgument)

   End Sub
   Public Overridable Sub Save(ByVal Path As String)

   End Sub
   Public Overridable Function Load(ByVal Path As String) As IAINetwork
      Return Nothing
   End Function


   Public Overridable Function GetAnswer(ByVal e As IAINetworkAnswerInputArgument) As IAINetworkAnswerResultArgument


      Return Nothing
   End Function

   Overridable Friend Sub DoWork(ByVal sender As Object, ByVal Args As System.ComponentModel.DoWorkEventArgs)

   End Sub
   ''' <summary>
   ''' Runs on the worker thread: stamps LastTrained and sets Status to Training before the
   ''' overridable DoWork does the actual training.
   ''' </summary>
   Private Sub Threader_DoWork(ByVal sender As Object, ByVal Args As System.ComponentModel.DoWorkEventArgs) Handles Threader.DoWork
      LastTrained = Now
      Status = IAINetworkStatus.EnumStatus.Training
      Me.DoWork(sender, Args)
   End Sub
   ''' <summary>
   ''' Keeps the latest error and iteration count from the reported state before passing it to
   ''' OnProgress subscribers.
   ''' </summary>
   Private Sub Threader_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles Threader.ProgressChanged

      With CType(e.UserState, NetworkProgressState)
         LastError = .CurrentError
         LastTrainingInteration = .Interation
      End With

      RaiseEvent OnProgress(CType(e.UserState, NetworkProgressState))

   End Sub
   ''' <summary>
   ''' A run that ends without an exception, including one stopped by Cancel, is marked Ready and
   ''' saved to BrainSourcePath. An exception marks it Ready_Not_Trained and skips saving.
   ''' OnCompleted fires in both cases.
   ''' </summary>
   Private Sub Threader_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Threader.RunWorkerCompleted
      LastTrainedEnd = Now
      If e.Error Is Nothing Then
         Status = IAINetworkStatus.EnumStatus.Ready
         Me.Save(BrainSourcePath)
      Else
         Status = IAINetworkStatus.EnumStatus.Ready_Not_Trained
      End If

      RaiseEvent OnCompleted()
   End Sub


   Public Function IsTheSame(ByVal e As IAINetworkID) As Boolean
      ' All three identifiers must match; And evaluates every comparison.
      Return (e.UniqueGUID = UniqueGUID And e.BrainID = BrainID And AccountID = e.AccountID)
   End Function

   Public Shared Function GetFileName(ByVal BrainID As String) As String
      ' For example, "alpha" gives "alpha.brain".
      Return BrainID & ".brain"
   End Function

#Region "IDisposable Support"
   Private disposedValue As Boolean ' To detect redundant calls

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      ' Only the first call with disposing True raises OnReleaseEventHandlers; later calls do
      ' nothing.
      If Not Me.disposedValue Then
         If disposing Then
            ReleaseEventHandlers()
         End If

      End If
      Me.disposedValue = True

   End Sub
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
   ''' <summary>
   ''' Lets subscribers detach their own handlers; it can also be called directly without disposing.
   ''' </summary>
   Public Sub ReleaseEventHandlers()
      RaiseEvent OnReleaseEventHandlers()
   End Sub
#End Region

End Class
