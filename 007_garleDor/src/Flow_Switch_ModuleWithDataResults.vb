''' <summary>
''' Reports whether the input of a workflow module target is valid. GetData returns a single
''' positive status item when the input validates. Otherwise it returns an output that carries the
''' input's errors.
''' </summary>
<Serializable>
Public NotInheritable Class Flow_Switch_ModuleWithDataResults
    Inherits Addin.StrategyUtilityBase

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim o As New Addin.AddinClassInfo
            o.Title = "[i] Module With Data Results"
            o.Description = "Used to define a workflow target."
            o.UniqueGUID = "8371891F-A13F-403A-8994-79AF69D12439"
            o.AddinType = Addin.AddinClassInfo.EnumAddinType.WorkflowUtility
            o.Version = 1
            o.Released = New Date(2018, 6, 3)
            Return o
        End Get
    End Property

    Public Function GetData(ByVal e As Flow_Switch_ModuleWithDataResultsInput) As Addin.StrategyUtilityOutput
        Dim retVal As New Addin.StrategyUtilityOutput
        If e.IsValid Then
            retVal.Add(New Addin.StrategyUtilityItemStatus(True))
        Else
            retVal.Errors.Clear()
            retVal.Errors.Add(e.Errors)
            ' This keeps an invalid input from ever producing an output without errors, even when
            ' the input recorded no error text.
            If retVal.Errors.HasErrors = False Then retVal.Errors.Add("Check input")
        End If
        Return retVal
    End Function

End Class
