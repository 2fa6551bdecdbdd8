' Maps trading signal inputs to neural networks kept in NetworkApp, addressed through an
' identifier built from each input. CreateBrain adds a network when none exists and then trains
' it, GetBrainAnswer feeds current data rows through a ready network, and TrainBrain submits
' training data. When the training data has errors, TrainBrain starts a background worker that
' keeps retrying training until the status reports training or a timeout passes. The Pings
' dictionary tracks those workers, is read and changed on caller and worker threads under
' SyncLock, and is cleared of finished workers at the start of each TrainBrain call.
Imports System.ComponentModel
Imports System.Threading
Imports SylaTro
Imports SylaTro.AI
Imports garleDor.Addin
Imports garleDor.AIRS.Interfaces
Imports garleDor.AIRS.Trading.Addin
Imports garleDor.Core
Imports garleDor.Linx
Imports garleDor.Extension
Imports A

Namespace AIRS.Applications
    <Serializable>
    Public NotInheritable Class AIRS_TradingApplication
        Inherits BaseApplication
        Implements IAIRSTradingApplicationInterface

#Region "Constructors"
        Sub New(ByVal e As MasterApplication)
            MyBase.New(e)
            ' Points the network store at the networks-data folder before any brain call can reach
            ' it.
            NetworkApp.RootPath = e.Applications.IO.GetApplicationPathFolder(AddInSystemInfoApplication.EnumSubDirectory.NetworksData)
        End Sub
#End Region

#Region "Private Members"
        Friend NetworkApp As New IAIApplication
        Friend Pings As New Dictionary(Of String, BackgroundWorker)

        Private Const LocalAccount As String = "LocalAccount"

        ''' <summary>
        ''' A new identifier is built on every call from the fixed account name, the input's GUID
        ''' and its brain ID, so inputs sharing GUID and brain ID address the same network.
        ''' </summary>
        Private Function ID(ByVal e As AIRS_SignalInputBase) As IAINetworkID
            Dim z As New IAINetworkID(LocalAccount, e.UniqueGUID, e.UniqueBrainID)
            Return z
        End Function

#End Region

#Region "Public Members"
        Public Function BrainExist(e As AIRS_SignalInputBase) As Boolean Implements IAIRSTradingApplicationInterface.BrainExist
            Return NetworkApp.NetworkExist(ID(e))
        End Function

        Public Function DeleteBrain(e As AIRS_SignalInputBase) As Boolean Implements IAIRSTradingApplicationInterface.DeleteBrain
            Return NetworkApp.DeleteNetwork(ID(e))
        End Function

        Public Function GetBrainStatus(e As AIRS_SignalInputBase) As AIRS_BrainStatus Implements IAIRSTradingApplicationInterface.GetBrainStatus
            Dim _Status = NetworkApp.GetNetworkStatus(ID(e))
            Return New AIRS_BrainStatus(_Status.Status)
        End Function

        Public Function CreateBrain(o As AIRS_SignalBase, e As AIRS_SignalInputBase) As AIRS_BrainStatus Implements IAIRSTradingApplicationInterface.CreateBrain
            ' For an existing network the structure step is skipped, and the call only retrains
            ' it.
            If BrainExist(e) = False Then
                Dim _StrucuteBrain As AIRS_NetworkStructure = o.GetNetworkStructure(e)
                Dim _new_argument As New IAINetworkStructureArgument

                With _new_argument
                    .HiddenLayers = _StrucuteBrain.HiddenLayers
                    .HiddenLayerSize = _StrucuteBrain.HiddenLayerSize
                    .InputLayerSize = _StrucuteBrain.InputLayerSize
                    .OutputLayerSize = _StrucuteBrain.OutputLayerSize
                    .NetworkType = _StrucuteBrain.NetworkType
                End With

                NetworkApp.AddNewNetwork(_new_argument, ID(e))
            End If
            Return TrainBrain(o, e)
        End Function

        Public Function GetBrainAnswer(o As AIRS_SignalBase, e As AIRS_SignalInputBase) As AIRS_BrainAnswers Implements IAIRSTradingApplicationInterface.GetBrainAnswer
            Dim _data As AIRS_BrainData = o.GetCurrentStateData(e)
            Dim _brain_answers As New AIRS_BrainAnswers
            ' When the data has errors, they are copied into the answers and the network is never
            ' consulted.
            If _data.Errors.HasErrors() = False Then

                Dim Network As IAINetworkBase = NetworkApp.GetNetwork(ID(e))
                If Network Is Nothing Then
                    _brain_answers.Errors.Add("Network is deleted.")
                Else
                    If Network.Status = IAINetworkStatus.EnumStatus.Ready Then
                        Dim _input As New IAINetworkAnswerInputArgument

                        For Each inputRow In _data.InputRows
                            ' Clearing before each row means every GetAnswer call sees exactly one
                            ' row; three input rows give three calls and three answer rows, each
                            ' under its row's key.
                            _input.InputRows.Clear()
                            _input.AddInputRow(inputRow.Value)
                            Dim _result = Network.GetAnswer(_input)
                            _brain_answers.AddAnswersRow(inputRow.Key, _result.Outputs)
                        Next
                    Else
                        _brain_answers.Errors.Add("Network is not ready.")
                    End If
                End If
            Else
                _brain_answers.Errors.AddRange(_data.Errors)
            End If
            Return _brain_answers
        End Function

        Public Function TrainBrain(o As AIRS_SignalBase, e As AIRS_SignalInputBase) As AIRS_BrainStatus Implements IAIRSTradingApplicationInterface.TrainBrain
            Dim _data As AIRS_BrainData = o.GetTrainingData(e)
            Dim _new_training As New IAINetworkTrainingArgument
            Dim _Status As New IAINetworkStatus
            ' Removes finished workers first, so a key whose earlier ping ended can start a new
            ' ping below.
            PingTrainingAll()
            If _data.Errors.HasErrors = False Then
                With _new_training
                    .AddInputRange(_data.InputRows)
                    .AddOutputRange(_data.OutputRows)
                    .Max_Learning_Interations = e.Max_Learning_Interations
                    .Timeout_Time_In_Minutes = e.Timeout_Time_In_Minutes
                    .Target_Error_Threshold = Convert.ToDouble(e.Target_Error_Threshold)
                End With
                _Status = NetworkApp.TrainNetwork(ID(e), _new_training)
            Else
                ' On data errors nothing is sent to the network; the status reports Unknown and a
                ' background retry is requested.
                _Status.Status = IAINetworkStatus.EnumStatus.Unknown
                PingTraining(o, e)
            End If
            Return New AIRS_BrainStatus(_Status.Status)
        End Function

        Private Sub PingTrainingAll()
            SyncLock Pings
            ' ToList copies the matching entries, so removing keys from Pings inside ForEach does
            ' not change the sequence being walked; the handler is detached before each removal.
            Pings.Where(Function(p) Not p.Value.IsBusy).ToList().ForEach(Sub(t)
                                                                             RemoveHandler t.Value.DoWork, AddressOf PingTrainingStatus
                                                                             Pings.Remove(t.Key)
                                                                         End Sub)
            End SyncLock
        End Sub

        Friend Sub PingTraining(o As AIRS_SignalBase, e As AIRS_SignalInputBase)
            ' Acts only while the network still needs training. The key pairs the add-in GUID with
            ' the brain ID, and the ContainsKey check under the lock allows one worker per pair.
            If NetworkApp.GetNetworkStatus(ID(e)).RequiresTraining() Then
                Dim _key_id As String = o.AddinInfo.UniqueGUID & "_" & e.UniqueBrainID
                'Check to see if is running!
                SyncLock Pings
                If Not Pings.ContainsKey(_key_id) Then
                    Dim _thread As New BackgroundWorker
                    AddHandler _thread.DoWork, AddressOf PingTrainingStatus
                    ' The argument array order (signal, input, this application) must match the
                    ' positions PingTrainingStatus reads: 0, 1 and 2.
                    _thread.RunWorkerAsync(New Object() {o, e, Me})
                    Pings.Add(_key_id, _thread)
                End If
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Each pass checks whether training has started, then the timeout, then waits one second
        ''' and calls TrainBrain again. With Ping_Timeout_Time_In_Minutes at 2, this allows at most
        ''' about 120 attempts. TrainBrain calls made from here find this worker still busy, so they
        ''' neither remove its key nor start a second worker.
        ''' </summary>
        Private Sub PingTrainingStatus(ByVal A As Object, ByVal B As DoWorkEventArgs)
            Dim _worker As BackgroundWorker = A
            Dim _signal As AIRS_SignalBase = B.Argument(0)
            Dim _input As AIRS_SignalInputBase = B.Argument(1)
            Dim _AIRSApp As AIRS_TradingApplication = B.Argument(2)
            Dim _status As New AIRS_BrainStatus
            Dim _start_time = Now
            Do

                If _status.IsTraining() = True Then Exit Do
                If Math.Abs(Now.Subtract(_start_time).TotalMinutes) > _input.Ping_Timeout_Time_In_Minutes Then Exit Do
                Thread.Sleep(1000)
                _status.Status = _AIRSApp.TrainBrain(_signal, _input).Status
            Loop
        End Sub

#End Region

    End Class
End Namespace
