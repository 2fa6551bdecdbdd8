' Stand-in for Encog's ActivationTANH, written for this project: no registry here serves Encog.
Namespace Engine.Network.Activation
   ''' <summary>
   ''' The hyperbolic tangent: outputs between -1 and 1.
   ''' </summary>
   <Serializable()>
   Public Class ActivationTANH

      Friend Function Activate(ByVal Sum As Double) As Double
         Return Math.Tanh(Sum)
      End Function

      ''' <summary>
      ''' The slope of the curve, worked out from the output the neuron gave.
      ''' </summary>
      Friend Function Derivative(ByVal Output As Double) As Double
         Return 1 - Output * Output
      End Function

   End Class
End Namespace
