''' <summary>
''' Input ticker symbols via a file
''' </summary>
Public NotInheritable Class SymbolSelection_FromFile
    Inherits garleDor.Addin.SymbolSelectorBase

    ''' <summary>
    ''' Symbols are added only when a file exists at FilePath, and they come from the input's
    ''' SymbolsToList. A missing file returns an empty list with no error.
    ''' </summary>
    Public Function GetData(e As SymbolSelection_FromFile_Input) As Addin.SymbolSelectorOutput
        Dim obj_To_Return As New Addin.SymbolSelectorOutput

        If IO.File.Exists(e.FilePath) Then
            obj_To_Return.Data.AddRange(e.SymbolsToList)
        End If

        Return obj_To_Return

    End Function


    Public Overrides Function GetSymbolSelectorUserControl() As Addin.SymbolSelectorUserControl
        ' The shared control is built in From_File mode, so its Browse button writes the chosen
        ' path into SymbolSelection_FromFile_Input.FilePath, which GetData then checks.
        Return New SymbolSelection_FromFile_UserControl(SymbolSelection_FromFile_UserControl.EnumInterface.From_File)
    End Function


    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get

            ' Add-in metadata is rebuilt on every read, so each caller gets a new AddinClassInfo.
            Dim obj_to_return As New Addin.AddinClassInfo With {.Title = "[i] From File",
                                                               .Description = "Uses file on disk as symbol data source."}

            obj_to_return.UniqueGUID = "BA4558E6-9ED6-49D0-BAE4-CA2E5095469F"
            obj_to_return.AddinType = Addin.AddinClassInfo.EnumAddinType.SymbolSelector
            obj_to_return.Released = #03/02/2014#
            obj_to_return.QuickInfoURL = "http://docs.example/Help/Manual/05_Working_With_Platform/_Strategies/Strategy_Reference/SymbolSelector/20_From_File.htm"

            Return obj_to_return
        End Get
    End Property


End Class
