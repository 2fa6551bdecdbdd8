''' <summary>
''' Carries a command's outcome, holding any captured exception plus the ProcessingBehavior that
''' CommandHUB sets.
''' </summary>
Public NotInheritable Class CommandLineResult
    Public Property Exception As Exception
    Public Property ProcessingBehavior As garleDor.CommandLine.Common.CommandHUB.EnumProcessingBehavior
End Class
