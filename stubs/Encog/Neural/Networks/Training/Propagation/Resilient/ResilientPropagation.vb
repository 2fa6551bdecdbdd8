' Stand-in for Encog's ResilientPropagation, written for this project: no registry here serves Encog.
Imports Encog.ML.Data.Basic

Namespace Neural.Networks.Training.Propagation.Resilient
   ''' <summary>
   ''' Resilient propagation (RPROP): each weight moves against the sign of its gradient over the
   ''' whole data set, by a step of its own that grows while the sign holds and shrinks when it flips.
   ''' </summary>
   Public Class ResilientPropagation
      Private Const InitialStep As Double = 0.1
      Private Const MaximumStep As Double = 50
      Private Const MinimumStep As Double = 0.000001

      Private ReadOnly Network As BasicNetwork
      Private ReadOnly Training As BasicMLDataSet
      ' Laid out as the network's weights.
      Private Steps, LastGradients As Double()()()

      Public Sub New(ByVal network As BasicNetwork, ByVal training As BasicMLDataSet)
         Me.Network = network
         Me.Training = training
      End Sub

      ''' <summary>
      ''' The mean squared error over all outputs of all rows, measured in the last iteration.
      ''' </summary>
      Public Property [Error] As Double

      ''' <summary>
      ''' One pass over the data set, then one step for every weight.
      ''' </summary>
      Public Sub Iteration()
         Dim Weights = Network.Structure.Weights
         Dim Layers = Network.Structure.Layers
         If Steps Is Nothing Then
            Steps = Filled(Weights, InitialStep)
            LastGradients = Filled(Weights, 0)
         End If
         Dim Gradients = Filled(Weights, 0)
         Dim SquaredErrors As Double = 0

         For Row = 0 To Training.Input.Length - 1
            Dim Outputs = Network.Forward(Training.Input(Row))
            Dim Top = Weights.Length
            Dim Deltas(Outputs(Top).Length - 1) As Double
            For J = 0 To Deltas.Length - 1
               Dim Difference = Outputs(Top)(J) - Training.Ideal(Row)(J)
               SquaredErrors += Difference * Difference
               Deltas(J) = Difference * Layers(Top).Activation.Derivative(Outputs(Top)(J))
            Next

            For L = Top - 1 To 0 Step -1
               Dim Below(Outputs(L).Length - 1) As Double
               For J = 0 To Deltas.Length - 1
                  Dim W = Weights(L)(J)
                  Dim G = Gradients(L)(J)
                  For I = 0 To W.Length - 2
                     G(I) += Deltas(J) * Outputs(L)(I)
                     Below(I) += Deltas(J) * W(I)
                  Next
                  If Layers(L + 1).HasBias Then G(W.Length - 1) += Deltas(J)
               Next
               If L > 0 Then
                  For I = 0 To Below.Length - 1
                     Below(I) *= Layers(L).Activation.Derivative(Outputs(L)(I))
                  Next
               End If
               Deltas = Below
            Next
         Next
         [Error] = SquaredErrors / (Training.Ideal.Length * Training.Ideal(0).Length)

         For L = 0 To Weights.Length - 1
            For J = 0 To Weights(L).Length - 1
               For I = 0 To Weights(L)(J).Length - 1
                  Dim Gradient = Gradients(L)(J)(I)
                  Dim Turn = Gradient * LastGradients(L)(J)(I)
                  If Turn < 0 Then
                     ' The sign flipped: the last step went too far. Shrink, and skip this move.
                     Steps(L)(J)(I) = Math.Max(Steps(L)(J)(I) * 0.5, MinimumStep)
                     LastGradients(L)(J)(I) = 0
                  Else
                     If Turn > 0 Then Steps(L)(J)(I) = Math.Min(Steps(L)(J)(I) * 1.2, MaximumStep)
                     Weights(L)(J)(I) -= Math.Sign(Gradient) * Steps(L)(J)(I)
                     LastGradients(L)(J)(I) = Gradient
                  End If
               Next
            Next
         Next
      End Sub

      ''' <summary>
      ''' Lets go of the steps and gradients; the weights stay in the network.
      ''' </summary>
      Public Sub FinishTraining()
         Steps = Nothing
         LastGradients = Nothing
      End Sub

      Private Shared Function Filled(ByVal Shape As Double()()(), ByVal Value As Double) As Double()()()
         Return Shape.Select(Function(Layer) Layer.Select(Function(Neuron) Enumerable.Repeat(Value, Neuron.Length).ToArray()).ToArray()).ToArray()
      End Function

   End Class
End Namespace
