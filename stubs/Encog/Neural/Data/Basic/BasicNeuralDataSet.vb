' Stand-in for Encog's BasicNeuralDataSet, written for this project: no registry here serves Encog.
Imports Encog.ML.Data.Basic

Namespace Neural.Data.Basic
   <Serializable()>
   Public Class BasicNeuralDataSet
      Inherits BasicMLDataSet

      Public Sub New(ByVal input As Double()(), ByVal ideal As Double()())
         MyBase.New(input, ideal)
      End Sub

   End Class
End Namespace
