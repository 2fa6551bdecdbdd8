Imports System.IO
Imports System.Threading
Imports SylaTro.AI

''' <summary>
''' Builds a network through the registry, trains it on exclusive or, prints its answers, then
''' reads it back from disk and prints them again.
''' </summary>
Module Program
   ''' <summary>
   ''' These four rows form the exclusive or truth table. Each row of Inputs pairs with the value at
   ''' the same index in Outputs.
   ''' </summary>
   Private ReadOnly Inputs As Double()() = {New Double() {0, 0}, New Double() {0, 1}, New Double() {1, 0}, New Double() {1, 1}}
   Private ReadOnly Outputs As Double() = {0, 1, 1, 0}

   Sub Main()
      Dim App As New IAIApplication With {.RootPath = Path.Combine(Path.GetTempPath(), "SylaTroAI.Example")}
      Dim ID As New IAINetworkID("LocalAccount", "Example", "ExclusiveOr")

      ' The network is deleted first, so each run starts from a newly built network under the same
      ' ID.
      App.DeleteNetwork(ID)
      ' The network has two inputs, one for each operand, eight hidden units, and one output.
      App.AddNewNetwork(New IAINetworkStructureArgument With {.InputLayerSize = 2, .HiddenLayerSize = 8, .OutputLayerSize = 1}, ID)

      ' Training ends when the error reaches 0.001 or after 5000 iterations, whichever comes
      ' first.
      Dim Training As New IAINetworkTrainingArgument With {.Target_Error_Threshold = 0.001, .Max_Learning_Interations = 5000}
      For I = 0 To Inputs.Length - 1
         Training.AddInputRow(Inputs(I).ToList())
         Training.AddOutputRow(New List(Of Double) From {Outputs(I)})
      Next

      Dim Network = App.GetNetwork(ID)
      Dim Done As New ManualResetEventSlim
      ' The handler is attached before TrainNetwork is called, so a quick completion cannot be
      ' missed. Done.Wait below blocks until it fires.
      AddHandler Network.OnCompleted, Sub() Done.Set()
      Console.WriteLine("Status: {0}", App.TrainNetwork(ID, Training).Status)
      Done.Wait()
      Console.WriteLine("Trained: {0}, status {1}", Network.TrainingStopType, App.GetNetworkStatus(ID).Status)
      PrintAnswers(Network)

      ' A second application over the same RootPath reads the network back from disk. Its answers
      ' should match the ones printed above.
      Dim Reloaded = New IAIApplication With {.RootPath = App.RootPath}.GetNetwork(ID)
      Console.WriteLine("Reloaded from {0}:", App.RootPath)
      PrintAnswers(Reloaded)
   End Sub

   Private Sub PrintAnswers(ByVal Network As IAINetworkBase)
      For I = 0 To Inputs.Length - 1
         Dim Input As New IAINetworkAnswerInputArgument
         Input.AddInputRow(Inputs(I).ToList())
         ' The answer is shown to three decimals, next to the table's expected value.
         Console.WriteLine("  {0} xor {1} = {2:0.000} (table: {3})", Inputs(I)(0), Inputs(I)(1), Network.GetAnswer(Input).Outputs(0), Outputs(I))
      Next
   End Sub
End Module
