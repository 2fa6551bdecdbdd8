''' <summary>
''' IAINetworkAnswerResultArgument holds a copy of a network's outputs,
''' IAINetworkAnswerInputArgument adds nothing to its base, and NetworkProgressState tracks one
''' training run. Each loop pass increments the iteration, stores the current error and updates the
''' percentage. IsComplete then checks whether a time, error or iteration limit has been reached,
''' and it records which limit stopped training.
''' </summary>
Public Class IAINetworkAnswerResultArgument
   Public Sub New(ByVal e As IEnumerable(Of Double))
      Outputs.Clear()
      For Each Item As Double In e
         Outputs.Add(Item)
      Next

   End Sub

   Public Property Outputs As New List(Of Double)

End Class

Public Class IAINetworkAnswerInputArgument
   Inherits IAIDataInputOutputBaseClass

End Class

Public Class NetworkProgressState
   Enum EnumTrainingStopType
      Na
      Stopped_By_Time_Limit
      Stopped_By_Error_Limit
      Stopped_By_Interation_Limit
   End Enum

   Public Property TrainingStopType As EnumTrainingStopType = EnumTrainingStopType.Na

   Public Property Started As Date = Now
   Public Property PercentageComplete As Integer

   Public Property InitialError As Double

   ''' <summary>
   ''' Starts very high so the error limit cannot trigger before the first iteration sets a real
   ''' error.
   ''' </summary>
   Public Property CurrentError As Double = 1000000000


   Public Property TargetError As Double
   Public Property MaxInterations As Integer = 1000
   Public Property Timeout_Time_In_Minutes As Integer


   Public Function ElaspedTime() As String
      Return String.Format("Running {0} Mins", FormatNumber(Math.Abs(Now.Subtract(Started).TotalMinutes), 1))
   End Function

   Public Property Interation As Integer
   Public Sub InterationIncrement()
      Interation += 1
   End Sub

   ''' <summary>
   ''' The first iteration's error becomes the baseline. With a target, an initial error of 0.5, a
   ''' target of 0.1 and a current error of 0.3 give 50. Without a target, 250 of 1000 iterations
   ''' give 25. Results can fall outside 0 to 100.
   ''' </summary>
   Public Sub UpdatePercentageComplete()
      If Interation = 1 Then InitialError = CurrentError
      If TargetError > 0 Then
         If InitialError <> TargetError Then PercentageComplete = CInt(((InitialError - CurrentError) / (InitialError - TargetError)) * 100)
      Else
         PercentageComplete = CInt(Interation / MaxInterations * 100)
      End If

   End Sub

   Public Function IsComplete() As Boolean


      ' Time is checked first, then error, then iterations. A timeout or target of zero or less
      ' disables that check, and an error of exactly zero never stops on error.
      If Math.Abs(Now.Subtract(Started).TotalMinutes) >= Timeout_Time_In_Minutes And Timeout_Time_In_Minutes > 0 Then
         TrainingStopType = EnumTrainingStopType.Stopped_By_Time_Limit
         Return True
      End If
      If TargetError > 0 And CurrentError <= TargetError And CurrentError <> 0 Then
         TrainingStopType = EnumTrainingStopType.Stopped_By_Error_Limit
         Return True
      End If

      If Interation >= MaxInterations Then TrainingStopType = EnumTrainingStopType.Stopped_By_Interation_Limit

      Return Interation >= MaxInterations
   End Function


End Class
