''' <summary>
''' Names one network: the account, the owner's unique GUID and the brain.
''' </summary>
Public Class IAINetworkID

   Public Sub New(ByVal AccountID As String, ByVal UniqueGUID As String, ByVal BrainID As String)
      Me.AccountID = AccountID
      Me.UniqueGUID = UniqueGUID
      Me.BrainID = BrainID
   End Sub

   Public Property AccountID As String
   Public Property UniqueGUID As String
   Public Property BrainID As String

End Class
