' Stand-in for Encog's BasicNetwork, written for this project: no registry here serves Encog.
Imports Encog.Neural.Networks.Layers
Imports Encog.Neural.Networks.Structure

Namespace Neural.Networks
   ''' <summary>
   ''' A dense feed-forward network: each neuron after the input layer takes every output of the
   ''' layer before it, plus its bias where its layer has one, through the layer's activation.
   ''' </summary>
   <Serializable()>
   Public Class BasicNetwork

      Public ReadOnly Property [Structure] As New NeuralStructure

      Public Sub AddLayer(ByVal layer As BasicLayer)
         [Structure].Layers.Add(layer)
      End Sub

      Public ReadOnly Property OutputCount As Integer
         Get
            Return [Structure].Layers.Last.NeuronCount
         End Get
      End Property

      ''' <summary>
      ''' Gives every weight and bias a random value between -1 and 1.
      ''' </summary>
      Public Sub Reset()
         Dim Random As New Random
         For Each Layer In [Structure].Weights
            For Each Neuron In Layer
               For I = 0 To Neuron.Length - 1
                  Neuron(I) = Random.NextDouble() * 2 - 1
               Next
            Next
         Next
      End Sub

      Public Sub Compute(ByVal input As Double(), ByVal output As Double())
         Array.Copy(Forward(input).Last, output, OutputCount)
      End Sub

      ''' <summary>
      ''' The outputs of every layer for one input row, the input row first.
      ''' </summary>
      Friend Function Forward(ByVal Input As Double()) As Double()()
         Dim Outputs([Structure].Weights.Length)() As Double
         Outputs(0) = Input
         For L = 0 To [Structure].Weights.Length - 1
            Dim Layer = [Structure].Layers(L + 1)
            ReDim Outputs(L + 1)(Layer.NeuronCount - 1)
            For J = 0 To Layer.NeuronCount - 1
               Dim W = [Structure].Weights(L)(J)
               Dim Sum As Double = If(Layer.HasBias, W(W.Length - 1), 0)
               For I = 0 To W.Length - 2
                  Sum += W(I) * Outputs(L)(I)
               Next
               Outputs(L + 1)(J) = Layer.Activation.Activate(Sum)
            Next
         Next
         Return Outputs
      End Function

   End Class
End Namespace
