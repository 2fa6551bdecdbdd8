' Stand-in for Encog's BasicMLDataSet, written for this project: no registry here serves Encog.
Namespace ML.Data.Basic
   ''' <summary>
   ''' Rows of input and, row for row, the output the network should give.
   ''' </summary>
   <Serializable()>
   Public Class BasicMLDataSet
      Friend ReadOnly Input As Double()()
      Friend ReadOnly Ideal As Double()()

      Public Sub New(ByVal input As Double()(), ByVal ideal As Double()())
         Me.Input = input
         Me.Ideal = ideal
      End Sub

   End Class
End Namespace
