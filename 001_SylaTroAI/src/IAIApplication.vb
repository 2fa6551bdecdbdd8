Imports System.IO

''' <summary>
''' Keeps the networks: each one is saved as RootPath\AccountID\UniqueGUID\BrainID.brain and, once
''' asked for, held in memory.
''' </summary>
Public Class IAIApplication

   Public Property RootPath As String

   Private ReadOnly Networks As New List(Of IAINetworkBase)

   Private Function GetPath(ByVal e As IAINetworkID) As String
      Return Path.Combine(RootPath, e.AccountID, e.UniqueGUID, IAINetworkBase.GetFileName(e.BrainID))
   End Function

   ''' <summary>
   ''' The network in memory, else the one saved on disk, else Nothing.
   ''' </summary>
   Public Function GetNetwork(ByVal e As IAINetworkID) As IAINetworkBase
      Dim Network As IAINetworkBase = Networks.Find(Function(n) n.IsTheSame(e))

      If Network Is Nothing AndAlso File.Exists(GetPath(e)) Then
         Network = New IAINetwork().Load(GetPath(e))
         Network.BrainSourcePath = GetPath(e)
         Networks.Add(Network)
      End If

      Return Network
   End Function

   Public Function NetworkExist(ByVal e As IAINetworkID) As Boolean
      Return GetNetwork(e) IsNot Nothing
   End Function

   Public Function GetNetworkStatus(ByVal e As IAINetworkID) As IAINetworkStatus
      Return New IAINetworkStatus(GetNetwork(e))
   End Function

   ''' <summary>
   ''' Builds the network, untrained, and saves it.
   ''' </summary>
   Public Sub AddNewNetwork(ByVal NetworkStructure As IAINetworkStructureArgument, ByVal e As IAINetworkID)
      Dim Network As New IAINetwork(NetworkStructure)
      Network.AccountID = e.AccountID
      Network.UniqueGUID = e.UniqueGUID
      Network.BrainID = e.BrainID
      Network.Status = IAINetworkStatus.EnumStatus.Ready_Not_Trained
      Network.BrainSourcePath = GetPath(e)
      Network.Save(Network.BrainSourcePath)
      Networks.Add(Network)
   End Sub

   Public Function DeleteNetwork(ByVal e As IAINetworkID) As Boolean
      Dim Network As IAINetworkBase = GetNetwork(e)
      If Network Is Nothing Then Return False

      Networks.Remove(Network)
      File.Delete(GetPath(e))
      Return True
   End Function

   ''' <summary>
   ''' Starts training in the background, unless the network is training already; a finished
   ''' training saves the network.
   ''' </summary>
   Public Function TrainNetwork(ByVal e As IAINetworkID, ByVal Training As IAINetworkTrainingArgument) As IAINetworkStatus
      Dim Network As IAINetworkBase = GetNetwork(e)
      If Network Is Nothing Then Return New IAINetworkStatus(Network)
      If Not Training.HasTrainginData() Then Return New IAINetworkStatus(IAINetworkStatus.EnumStatus.Data_Not_Ready)

      If Network.Status <> IAINetworkStatus.EnumStatus.Training Then
         Network.Status = IAINetworkStatus.EnumStatus.Training
         Network.Train(Training)
      End If

      Return New IAINetworkStatus(Network)
   End Function

End Class
