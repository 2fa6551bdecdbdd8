' Stand-in for Encog's NeuralStructure, written for this project: no registry here serves Encog.
Imports Encog.Neural.Networks.Layers

Namespace Neural.Networks.[Structure]
   ''' <summary>
   ''' The layers of a BasicNetwork and the weights between them.
   ''' </summary>
   <Serializable()>
   Public Class NeuralStructure
      Friend ReadOnly Layers As New List(Of BasicLayer)

      ''' <summary>
      ''' Weights(L)(J)(I) joins neuron I of layer L to neuron J of layer L + 1; the last I, one past
      ''' the neurons of layer L, is the bias of neuron J.
      ''' </summary>
      Friend Weights As Double()()()

      ''' <summary>
      ''' Makes room for the weights once all layers are added.
      ''' </summary>
      Public Sub FinalizeStructure()
         ReDim Weights(Layers.Count - 2)
         For L = 0 To Layers.Count - 2
            ReDim Weights(L)(Layers(L + 1).NeuronCount - 1)
            For J = 0 To Layers(L + 1).NeuronCount - 1
               ReDim Weights(L)(J)(Layers(L).NeuronCount)
            Next
         Next
      End Sub

   End Class
End Namespace
