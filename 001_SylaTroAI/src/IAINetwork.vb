Imports System.IO
Imports Encog.Engine.Network.Activation
Imports Encog.ML.Data.Basic
Imports Encog.Neural.Data.Basic
Imports Encog.Neural.Networks
Imports Encog.Neural.Networks.Layers
Imports Encog.Neural.Networks.Training.Propagation.Resilient

<Serializable()>
Public Class IAINetwork
   Inherits IAINetworkBase

   ''' <summary>
   ''' The network that Train hands to the worker thread and that Save serializes along with the
   ''' rest of this object.
   ''' </summary>
   Public Property network As BasicNetwork

   Public Sub New()

   End Sub
   Public Sub New(ByVal e As IAINetworkStructureArgument)
      CreateNetwork(e)
   End Sub


   ''' <summary>
   ''' Builds an input layer, then HiddenLayers tanh layers with bias, then a tanh output layer. For
   ''' example, sizes 3, two hidden layers of 5, and 1 give 3-5-5-1, and with zero hidden layers the
   ''' input feeds the output directly.
   ''' </summary>
   Private Sub CreateNetwork(ByVal e As IAINetworkStructureArgument)
      network = New BasicNetwork()

      network.AddLayer(New BasicLayer(e.InputLayerSize))

      For i = 0 To e.HiddenLayers - 1
         network.AddLayer(New BasicLayer(New ActivationTANH(), True, e.HiddenLayerSize))
      Next



      network.AddLayer(New BasicLayer(New ActivationTANH(), True, e.OutputLayerSize))
      ' FinalizeStructure must come before Reset, which gives the weights random starting values.
      network.Structure.FinalizeStructure()
      network.Reset()

   End Sub

   ''' <summary>
   ''' Runs on the worker thread with the object array built by Train. It trains one
   ''' resilient-propagation iteration at a time until NetworkProgressState reports a limit or
   ''' cancellation is requested.
   ''' </summary>
   Friend Overrides Sub DoWork(ByVal sender As Object, ByVal Args As System.ComponentModel.DoWorkEventArgs)
      Dim TrainingData As IAINetworkTrainingArgument = CType(Args.Argument(0), IAINetworkTrainingArgument)
      Dim network As BasicNetwork = CType(Args.Argument(1), BasicNetwork)
      Dim trainingSet As New BasicNeuralDataSet(TrainingData.ToInputRowsArrays, TrainingData.ToOutputRowsArrays)

      With New ResilientPropagation(network, trainingSet)

         Dim ProgressState As New NetworkProgressState()
         ProgressState.TargetError = TrainingData.Target_Error_Threshold
         ProgressState.MaxInterations = TrainingData.Max_Learning_Interations
         ProgressState.Timeout_Time_In_Minutes = TrainingData.Timeout_Time_In_Minutes

         ' IsComplete is checked before the first iteration, so an iteration cap of zero or less
         ' trains nothing.
         Do Until ProgressState.IsComplete
            .Iteration()
            ProgressState.InterationIncrement()
            ProgressState.CurrentError = .Error
            ProgressState.UpdatePercentageComplete()
            Me.Threader.ReportProgress(ProgressState.PercentageComplete, ProgressState)

            ' Cancelling leaves the loop without marking the result as cancelled, so the base
            ' class still saves, and TrainingStopType stays Na because IsComplete never returned
            ' True.
            If Me.Threader.CancellationPending Then Exit Do
         Loop

         Me.TrainingStopType = ProgressState.TrainingStopType

         .FinishTraining()

      End With
      trainingSet = Nothing


   End Sub
   ''' <summary>
   ''' RunWorkerAsync throws if a previous run on the same worker is still busy.
   ''' </summary>
   Public Overrides Sub Train(ByVal e As IAINetworkTrainingArgument)
      If Me.Threader Is Nothing Then Me.Threader = New ComponentModel.BackgroundWorker
      Me.Threader.WorkerReportsProgress = True
      Me.Threader.WorkerSupportsCancellation = True
      Me.Threader.RunWorkerAsync(New Object() {e, network})
   End Sub

   ''' <summary>
   ''' Only the first input row is read, and its length sets the input size; the output array is
   ''' sized from the network.
   ''' </summary>
   Public Overrides Function GetAnswer(ByVal e As IAINetworkAnswerInputArgument) As IAINetworkAnswerResultArgument
      Dim InputArray(e.InputRows(0).Count - 1) As Double
      Dim OutputArray(network.OutputCount - 1) As Double

      For i = 0 To e.InputRows(0).Count - 1
         InputArray(i) = e.InputRows(0)(i)
      Next

      Me.network.Compute(InputArray, OutputArray)
      Return New IAINetworkAnswerResultArgument(OutputArray)
   End Function

   ''' <summary>
   ''' Creates a missing folder and overwrites any existing file; a SerializationException is
   ''' written to the console and not rethrown.
   ''' </summary>
   Public Overrides Sub Save(ByVal Path As String)
      Dim Dir As String = New FileInfo(Path).Directory.FullName

      If Not System.IO.Directory.Exists(Dir) Then
         System.IO.Directory.CreateDirectory(Dir)
      End If

      Dim stream As FileStream = New FileStream(Path, FileMode.Create)
      Dim format As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

      Try
         format.Serialize(stream, Me)
      Catch e As System.Runtime.Serialization.SerializationException
         Console.WriteLine("Failed to serialize. Reason: " & e.Message)
      Finally
         stream.Close()
      End Try

   End Sub

   ''' <summary>
   ''' Returns a new deserialized instance rather than filling this one; deserialization errors are
   ''' logged and then rethrown.
   ''' </summary>
   Public Overrides Function Load(ByVal Path As String) As IAINetwork
      Dim stream As FileStream = New FileStream(Path, FileMode.Open)

      Try
         Dim format As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
         Return CType(format.Deserialize(stream), IAINetwork)
      Catch e As System.Runtime.Serialization.SerializationException
         Console.WriteLine("Failed to deserialize. Reason: " & e.Message)
         Throw
      Finally
         stream.Close()
      End Try

   End Function

End Class
