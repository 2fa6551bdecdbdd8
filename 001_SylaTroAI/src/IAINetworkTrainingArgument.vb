''' <summary>
''' Holds training rows plus the limits that IAINetwork.DoWork copies into NetworkProgressState: the
''' iteration cap, target error and timeout. The learning rate and momentum setters clamp their
''' values, so 2 becomes 1.0 for the rate and 0.8 becomes 0.5 for momentum.
''' </summary>
Public Class IAINetworkTrainingArgument
   Inherits IAIDataInputOutputBaseClass

   Public Property Max_Learning_Interations As Integer = 2000
   Public Property learningRate() As Double
      Get
         Return _learningRate
      End Get
      Set(ByVal value As Double)
         _learningRate = Math.Max(0.00001, Math.Min(1.0, value))
      End Set
   End Property
   Private _learningRate As Double = 1.0
   Public Property momentum() As Double
      Get
         Return _momentum
      End Get
      Set(ByVal value As Double)
         _momentum = Math.Max(0, Math.Min(0.5, value))
      End Set
   End Property
   Private _momentum As Double = 0.5


   Public Property Target_Error_Threshold As Double
   Public Property Timeout_Time_In_Minutes As Integer = 10

   Public Function HasTargetError() As Boolean
      ' Any nonzero value counts here, though the stop check in NetworkProgressState only acts on
      ' positive targets.
      Return Target_Error_Threshold <> 0
   End Function
   Public Function HasTrainginData() As Boolean
      Return InputRows.Count > 0 And OutputRows.Count > 0
   End Function

End Class
