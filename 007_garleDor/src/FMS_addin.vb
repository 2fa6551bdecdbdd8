''' <summary>
''' Registers a financial model solution whose model comes from script input. FMS_addinInput carries
''' that input and supplies the add-in's icon. FinancialModelSolution_FMS_addin describes the add-in
''' and validates the same input type in GetData, which GetFinancialModel also takes.
''' </summary>
<Serializable>
Public NotInheritable Class FMS_addinInput
    Inherits Script_AddinInput
    Implements Interfaces.IFinancialModelSolutionInput

    Public Overrides Function GetIconName(info As Addin.AddinClassInfo) As String
        Return "Advanced_FMS_addin.png"
    End Function
End Class

<Serializable>
Public NotInheritable Class FinancialModelSolution_FMS_addin
    Inherits Addin.FinancialModelSolutionRegistrant

    ''' <summary>
    ''' Builds a fresh descriptor on every read, so a caller's changes to the returned object do not
    ''' persist.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Dim buffer As New Addin.AddinClassInfo
            With buffer
                .Title = "[i] Financial Model Solution Registration by script."
                .Description = "Provides registration of model via script input."
                .UniqueGUID = "E8DA5D8B-A3A0-4F08-AF3B-1C3B8CB4FBED"
                .AddinType = Addin.AddinClassInfo.EnumAddinType.FinancialModelSolution
                .SortPriority = 2
                .Released = New Date(2018, 5, 10)
            End With
            Return buffer
        End Get
    End Property

    Public Function GetData(e As FMS_addinInput) As Addin.FinancialModelSolutionOutput
        Dim buffer As New Addin.FinancialModelSolutionOutput
        If Not e.IsValid Then
            buffer.Errors.Add(e.Errors)
            ' Input marked invalid may carry no error text; the generic message means the caller
            ' still receives an error instead of an empty list.
            If Not buffer.Errors.HasErrors Then
                buffer.Errors.Add("Check input")
            End If
            Return buffer
        End If
        Return buffer
    End Function

    Public Function GetFinancialModel(e As FMS_addinInput) As Addin.FinancialModel
        Return Nothing
    End Function
End Class
