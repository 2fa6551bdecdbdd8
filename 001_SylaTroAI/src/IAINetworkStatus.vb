Imports Encog
Imports Encog.Engine.Network.Activation
Imports Encog.ML.Data
Imports Encog.ML.Data.Basic
Imports Encog.Neural.Data.Basic
Imports Encog.Neural.Networks
Imports Encog.Neural.Networks.Layers
Imports Encog.Neural.Networks.Training.Propagation.Resilient
Imports Encog.Persist

Public Class IAINetworkStatus

   ''' <summary>
   ''' The network base sets Training when its worker starts, then Ready or Ready_Not_Trained when
   ''' the worker ends.
   ''' </summary>
   Enum EnumStatus
      Offline
      Does_Not_Exist
      Training
      Ready_Not_Trained
      Ready
      Data_Not_Ready
      Unknown
   End Enum

   Sub New()

   End Sub
   Sub New(ByVal e As EnumStatus)
      Me.Status = e
   End Sub

   ''' <summary>
   ''' A missing network reports Does_Not_Exist; otherwise its current status is copied.
   ''' </summary>
   Sub New(ByVal e As IAINetworkBase)
      Status = EnumStatus.Does_Not_Exist
      If e IsNot Nothing Then Status = e.Status
   End Sub

   Public Property Status As EnumStatus = EnumStatus.Does_Not_Exist

   Public Function IsReady() As Boolean
      Return Status = EnumStatus.Ready
   End Function
   ''' <summary>
   ''' True for every status except Training and Ready, such as Ready_Not_Trained, Offline or
   ''' Unknown.
   ''' </summary>
   Public Function RequiresTraining() As Boolean
      Return Status <> EnumStatus.Training And Status <> EnumStatus.Ready
   End Function
   Public Function IsTraining() As Boolean
      Return Status = EnumStatus.Training
   End Function

End Class
