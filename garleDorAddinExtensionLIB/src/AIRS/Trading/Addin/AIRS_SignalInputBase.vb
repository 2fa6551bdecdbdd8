Namespace AIRS.Trading.Addin

    ''' <summary>
    ''' The input of an AIRS signal: the brain (neural network) it trains and asks, known by the
    ''' add-in's UniqueGUID and the input's UniqueBrainID, and how the program trains it.
    ''' </summary>
    <Serializable()> Public Class AIRS_SignalInputBase : Inherits garleDor.Addin.SignalInput

        Public Property UniqueGUID As String
        Public Property UniqueBrainID As String
        Public Property Max_Learning_Interations As Integer = 2000
        Public Property Timeout_Time_In_Minutes As Integer = 10
        Public Property Target_Error_Threshold As Decimal
        ''' <summary>How long the program keeps retrying a training that could not start.</summary>
        Public Property Ping_Timeout_Time_In_Minutes As Integer = 5

    End Class

End Namespace
