' Stand-in for Encog's BasicLayer, written for this project: no registry here serves Encog.
Imports Encog.Engine.Network.Activation

Namespace Neural.Networks.Layers
   <Serializable()>
   Public Class BasicLayer
      Friend ReadOnly Activation As ActivationTANH
      Friend ReadOnly HasBias As Boolean
      Friend ReadOnly NeuronCount As Integer

      ''' <summary>
      ''' An input layer: it hands its values on as they are.
      ''' </summary>
      Public Sub New(ByVal neuronCount As Integer)
         Me.NeuronCount = neuronCount
      End Sub

      Public Sub New(ByVal activation As ActivationTANH, ByVal hasBias As Boolean, ByVal neuronCount As Integer)
         Me.Activation = activation
         Me.HasBias = hasBias
         Me.NeuronCount = neuronCount
      End Sub

   End Class
End Namespace
