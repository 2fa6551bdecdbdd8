''' <summary>
''' Contract for producing swing-point signal output from a typed signal input.
''' </summary>
Public Interface IGenerateSwingPointSignals(Of T As Addin.InputSignalBase)
    Function GenerateSwingPointSignals(ByVal e As T) As Addin.SignalOutput
End Interface
