Imports System.IO
Imports System.Threading
Imports SylaTro.AI
Imports Xunit

Public Class NetworkTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own class instance and therefore its own folder, so networks saved by one
    ''' test never appear in another. Dispose removes the folder.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SylaTroAI.Tests." & Guid.NewGuid().ToString())
    ''' <summary>
    ''' Every helper and test addresses the one network by this ID, including after a reload from
    ''' disk.
    ''' </summary>
    Private ReadOnly ID As New IAINetworkID("LocalAccount", "G1", "B7")
    ' Exclusive or: only a hidden layer can learn it.
    Private ReadOnly Inputs As Double()() = {New Double() {0, 0}, New Double() {0, 1}, New Double() {1, 0}, New Double() {1, 1}}
    ''' <summary>
    ''' The expected output for each row of Inputs, in the same order.
    ''' </summary>
    Private ReadOnly Outputs As Double() = {0, 1, 1, 0}

    Private Function NewApplication() As IAIApplication
        ' An application reads and writes networks under RootPath, so a second application on the
        ' same folder sees what the first one saved.
        Dim App As New IAIApplication With {.RootPath = Folder}
        Return App
    End Function

    Private Function AddNetwork() As IAIApplication
        Dim App = NewApplication()
        ' Two inputs and one output match the shape of the rows in Inputs and Outputs.
        App.AddNewNetwork(New IAINetworkStructureArgument With {.InputLayerSize = 2, .HiddenLayerSize = 8, .OutputLayerSize = 1}, ID)
        Return App
    End Function

    ''' <summary>Trains through the registry and waits until the network is saved.</summary>
    Private Function Train(ByVal App As IAIApplication, ByVal TargetError As Double, ByVal MaxIterations As Integer) As IAINetworkBase
        Dim Network = App.GetNetwork(ID)
        Dim Done As New ManualResetEventSlim
        ' The handler is attached before TrainNetwork so that a run that ends at once still sets
        ' the event.
        AddHandler Network.OnCompleted, Sub() Done.Set()
        ' Training ends at whichever limit is reached first: the error falls to TargetError, or
        ' MaxIterations passes have run.
        Dim Training As New IAINetworkTrainingArgument With {.Target_Error_Threshold = TargetError, .Max_Learning_Interations = MaxIterations}
        For I = 0 To Inputs.Length - 1
            Training.AddInputRow(Inputs(I).ToList())
            Training.AddOutputRow(New List(Of Double) From {Outputs(I)})
        Next
        ' A short run may already be done (Ready) when TrainNetwork reads the status back.
        Dim Started = App.TrainNetwork(ID, Training)
        Assert.True(Started.IsTraining() OrElse Started.IsReady())
        ' Wait returns False after 60 seconds without OnCompleted, which fails the test instead of
        ' hanging it.
        Assert.True(Done.Wait(60000))
        Return Network
    End Function

    ''' <summary>
    ''' Feeds each XOR row to the network separately and collects the single output of each, in the
    ''' order of Inputs.
    ''' </summary>
    Private Function Answers(ByVal Network As IAINetworkBase) As List(Of Double)
        Dim Result As New List(Of Double)
        For Each Row In Inputs
            Dim Input As New IAINetworkAnswerInputArgument
            Input.AddInputRow(Row.ToList())
            Dim Output = Network.GetAnswer(Input).Outputs
            Assert.Equal(1, Output.Count)
            Result.Add(Output(0))
        Next
        Return Result
    End Function

    <Fact>
    Public Sub TrainingReachesTheTargetErrorAndAnswers()
        Dim App = AddNetwork()
        Dim Network = Train(App, 0.001, 5000)

        ' With a 0.001 target and 5000 passes allowed, the error limit rather than the pass limit
        ' is expected to end training.
        Assert.Equal(NetworkProgressState.EnumTrainingStopType.Stopped_By_Error_Limit, Network.TrainingStopType)
        Assert.True(App.GetNetworkStatus(ID).IsReady())
        Dim Result = Answers(Network)
        For I = 0 To Outputs.Length - 1
            ' A band of 0.2 on each side: for input (0,1) the expected 1 allows an answer from 0.8
            ' to 1.2.
            Assert.InRange(Result(I), Outputs(I) - 0.2, Outputs(I) + 0.2)
        Next
    End Sub

    <Fact>
    Public Sub TrainingStopsAtTheTimeTheErrorOrTheIterationLimit()
        ' Training started two minutes ago with a one-minute timeout, so 2 > 1 and the state
        ' counts as stopped by time.
        Dim State As New NetworkProgressState With {.Timeout_Time_In_Minutes = 1, .Started = Now.AddMinutes(-2)}
        Assert.True(State.IsComplete())
        Assert.Equal(NetworkProgressState.EnumTrainingStopType.Stopped_By_Time_Limit, State.TrainingStopType)

        ' The current error of 0.005 is below the 0.01 target, so the state is complete by the
        ' error limit.
        State = New NetworkProgressState With {.TargetError = 0.01, .CurrentError = 0.005}
        Assert.True(State.IsComplete())
        Assert.Equal(NetworkProgressState.EnumTrainingStopType.Stopped_By_Error_Limit, State.TrainingStopType)

        ' At 2 of 3 iterations the state is not complete; after one increment it reaches 3 of 3
        ' and stops on the iteration limit.
        State = New NetworkProgressState With {.MaxInterations = 3, .Interation = 2}
        Assert.False(State.IsComplete())
        State.InterationIncrement()
        Assert.True(State.IsComplete())
        Assert.Equal(NetworkProgressState.EnumTrainingStopType.Stopped_By_Interation_Limit, State.TrainingStopType)
    End Sub

    <Fact>
    Public Sub AReloadedNetworkGivesTheSameAnswersAndTrainsAgain()
        ' A target error of 0 is never reached, so exactly 20 passes run. The answers are taken
        ' before this application is dropped.
        Dim Before = Answers(Train(AddNetwork(), 0, 20))

        ' A new application on the same folder has to load the network from disk.
        Dim App = NewApplication()
        Dim Reloaded = App.GetNetwork(ID)
        Assert.True(Reloaded.IsTheSame(ID))
        Assert.Equal(IAINetworkStatus.EnumStatus.Ready, Reloaded.Status)
        ' Identical answers show that the weights read back are the ones that were saved.
        Assert.Equal(Before, Answers(Reloaded))

        ' With a target of 0 again, three passes run and then stop, which shows a reloaded network
        ' can be trained further.
        Assert.Equal(NetworkProgressState.EnumTrainingStopType.Stopped_By_Interation_Limit, Train(App, 0, 3).TrainingStopType)
    End Sub

    <Fact>
    Public Sub AFailedTrainingIsNeitherReadyNorSavedAndMayStartAgain()
        Dim App = AddNetwork()
        Dim Network = App.GetNetwork(ID)
        Dim Done As New ManualResetEventSlim
        AddHandler Network.OnCompleted, Sub() Done.Set()
        ' One input value a row for a network of two inputs: the training fails.
        Dim Training As New IAINetworkTrainingArgument
        For I = 0 To Inputs.Length - 1
            Training.AddInputRow(New List(Of Double) From {Inputs(I)(0)})
            Training.AddOutputRow(New List(Of Double) From {Outputs(I)})
        Next
        ' Each row carries one value for a network with two inputs.
        App.TrainNetwork(ID, Training)
        Assert.True(Done.Wait(60000))

        Assert.False(App.GetNetworkStatus(ID).IsReady())
        ' A fresh application reads the network from disk and finds it untrained, so nothing of
        ' the failed run was saved.
        Assert.Equal(IAINetworkStatus.EnumStatus.Ready_Not_Trained, NewApplication().GetNetwork(ID).Status)
        Assert.True(App.GetNetworkStatus(ID).RequiresTraining())
        ' The same network then trains normally after the failure.
        Train(App, 0.001, 5000)
        Assert.True(App.GetNetworkStatus(ID).IsReady())
    End Sub

    <Fact>
    Public Sub ANetworkThatDoesNotExist()
        Dim App = AddNetwork()
        ' The first delete of an existing network returns True; the new application below shows
        ' that nothing was left on disk.
        Assert.True(App.DeleteNetwork(ID))

        App = NewApplication()
        Assert.False(App.NetworkExist(ID))
        Assert.Equal(IAINetworkStatus.EnumStatus.Does_Not_Exist, App.GetNetworkStatus(ID).Status)
        ' A missing network still reports that it requires training.
        Assert.True(App.GetNetworkStatus(ID).RequiresTraining())
        ' Training a missing network does not throw; the returned status says Does_Not_Exist.
        Assert.Equal(IAINetworkStatus.EnumStatus.Does_Not_Exist, App.TrainNetwork(ID, New IAINetworkTrainingArgument).Status)
        Assert.False(App.DeleteNetwork(ID))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive because the folder holds the saved network files.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class
