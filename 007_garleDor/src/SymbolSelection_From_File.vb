' Turns user input into lists of ticker symbols for a strategy's symbol selector. The input can be
' typed text, the text of a file, or the results of a stock scanner whose settings come from a
' file. All text goes through the same parsing, which splits on spaces, semicolons, commas and
' line breaks and drops blanks and duplicates. Each input class checks itself in IsValid, and each
' selector's GetData copies the parsed symbols into a SymbolSelectorOutput.
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Provider
Imports garleDor.Strategies
Imports garleDor.Addin
Imports System.IO

Public NotInheritable Class SymbolSelection_FromScanner_Input
    Inherits SymbolSelectorInput


    ''' <summary>
    ''' The settings object is created here so Save, Load, LoadFile and IsValid can use it without a
    ''' null check.
    ''' </summary>
    Public Sub New()
        ScannerSettings = New ScannerSetting
    End Sub


    Public Property FilePath As String
    Public Property Symbols As String
    Public Property ScannerSettings As ScannerSetting


    ''' <summary>
    ''' Returns an empty list, not an error, when the path is unset, the file is missing or reading
    ''' throws. Otherwise the whole file text goes through the list parser.
    ''' </summary>
    Public Function SymbolsToList() As List(Of String)
        Try
            If File.Exists(FilePath) Then
                Return SymbolSelection_FromList_Input.SymbolsToList(File.ReadAllText(FilePath))
            Else
                Return New List(Of String)
            End If
        Catch : Return New List(Of String) : End Try


    End Function

    ''' <summary>
    ''' Separators become commas before the split, so "AAPL; MSFT AAPL" becomes "AAPL,,MSFT,AAPL"
    ''' and ends as AAPL, MSFT. Only a carriage return and line feed pair counts as a line break.
    ''' Nothing or empty input gives an empty list.
    ''' </summary>
    Public Shared Function SymbolsToList(s As String) As List(Of String)
        Dim f As New List(Of String)
        If s <> Nothing Then
            Try
                Dim p = s.Replace(" ", ",").Replace(";", ",").Replace(vbNewLine, ",").Split(","c)
                ' Comparing with Nothing also drops the empty strings that adjacent separators
                ' produce. Distinct keeps first occurrences and compares case-sensitively.
                f = p.Where(Function(r) r <> Nothing).Distinct.ToList()
            Catch : End Try
        End If
        Return f
    End Function

    ''' <summary>
    ''' The settings are written under the key ScannerSettings after the base fields, and Load reads
    ''' back that same key.
    ''' </summary>
    Public Overrides Function Save() As Xml.Linq.XElement
        Dim e = MyBase.Save
        ScannerSettings.SaveToByKey(e, "ScannerSettings")

        Return e
    End Function

    Public Overrides Sub Load(e As System.Xml.Linq.XElement)
        MyBase.Load(e)
        ScannerSettings.LoadByKey(e, "ScannerSettings")
    End Sub

    ''' <summary>
    ''' Records the path and loads the settings at once. GetData reloads from this path later if the
    ''' file still exists.
    ''' </summary>
    Public Sub LoadFile(path As String)
        Me.FilePath = path
        ScannerSettings.LoadFromFile(path)

    End Sub

    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first, so the base check and the checks below build a fresh list. The
        ' result is false if any of them added an error.
        Errors.Clear()
        MyBase.IsValid()

        If FilePath = Nothing Then Errors.Add("Please select file path.")
        If Not ScannerSettings.HasSettings() Then Errors.Add("No scanner settings loaded.")

        Return Not Errors.HasErrors
    End Function
End Class
Public NotInheritable Class SymbolSelection_FromScanner
    Inherits SymbolSelectorBase


    Public Function GetData(e As SymbolSelection_FromScanner_Input) As SymbolSelectorOutput
        Dim o As New SymbolSelectorOutput
        ' Reloading on every call makes edits to the file take effect on the next run. If the file
        ' is missing, the settings already loaded are kept.
        If System.IO.File.Exists(e.FilePath) Then e.ScannerSettings.LoadFromFile(e.FilePath)

        If e.ScannerSettings.HasSettings Then
            Dim Prices As List(Of Abstracts.Quote) = e.ScannerSettings.Provider.GetScannerResultsOnDemand(e.ScannerSettings.Input)
            If Prices.Any Then
                o.Data.AddRange(Prices.Select(Function(p) p.symbol).ToList)
            End If
        End If

        ' The typed symbols are used only when the scanner produced no symbols.
        If Not o.Data.Any AndAlso e.Symbols <> Nothing Then
            o.Data.AddRange(SymbolSelection_FromScanner_Input.SymbolsToList(e.Symbols))
        End If

        Return o
    End Function

    ''' <summary>
    ''' Shares the user control class with the list selector, switched to its scanner mode.
    ''' </summary>
    Public Overrides Function GetSymbolSelectorUserControl() As SymbolSelectorUserControl
        Return New SymbolSelection_FromFile_UserControl(SymbolSelection_FromFile_UserControl.EnumInterface.From_Scanner)

    End Function

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim ep As New AddinClassInfo With {.Title = "[i] From Scanner", .Description = "Uses stock scanner to acquire potential symbol candidates."}
            ep.UniqueGUID = "DEFC3BDD-4E4E-4BE8-BF1E-D5EE128E5829"
            ep.AddinType = AddinClassInfo.EnumAddinType.Use_In_Symbol_Selector
            ep.Released = #10/03/2015#
            ep.QuickInfoURL = "http://docs.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/SymbolSelector/20_From_Scanner.htm"
            Return ep
        End Get
    End Property

End Class


Public NotInheritable Class SymbolSelection_FromList_Input
    Inherits SymbolSelectorInput


    <Display(Description:="Symbols separated by space, comma or semi-colon.")>
    Public Property Symbols As String


    Public Function SymbolsToList() As List(Of String)
        Return SymbolsToList(Symbols)
    End Function


    ''' <summary>
    ''' The file and scanner inputs also send their file text through this parser, so all sources
    ''' split and deduplicate the same way.
    ''' </summary>
    Public Shared Function SymbolsToList(s As String) As List(Of String)
        Dim f As New List(Of String)
        If s <> Nothing Then
            Try
                Dim p = s.Replace(" ", ",").Replace(";", ",").Replace(vbNewLine, ",").Split(","c)
                f = p.Where(Function(r) r <> Nothing).Distinct.ToList()
            Catch
            End Try
        End If
        Return f
    End Function

    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        MyBase.IsValid()

        ' Only checks that some text was entered. Text made only of separators passes this check
        ' yet yields an empty list.
        If Symbols = Nothing Then Errors.Add("Please add symbols.")

        Return Not Errors.HasErrors
    End Function
End Class

Public NotInheritable Class SymbolSelection_FromList
    Inherits SymbolSelectorBase


    ''' <summary>
    ''' Nothing and empty text skip the parser and leave the output empty.
    ''' </summary>
    Public Function GetData(e As SymbolSelection_FromList_Input) As SymbolSelectorOutput
        Dim o As New SymbolSelectorOutput
        If e.Symbols <> Nothing Then o.Data.AddRange(e.SymbolsToList)
        Return o
    End Function


    Public Overrides Function GetSymbolSelectorUserControl() As SymbolSelectorUserControl
        Return New SymbolSelection_FromFile_UserControl(SymbolSelection_FromFile_UserControl.EnumInterface.From_List)
    End Function

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim ep As New AddinClassInfo With {.Title = "[i] From List", .Description = "Uses list as symbol data source."}
            ep.UniqueGUID = "F037EC6B-D177-4D5A-995A-1C9ECF909639"
            ep.AddinType = AddinClassInfo.EnumAddinType.Use_In_Symbol_Selector
            ep.Released = #03/02/2014#
            ep.QuickInfoURL = "http://docs.example/DataWarehouse/Help/Manual/05_Working_With_garleDor/_Strategies/Strategy_Reference/SymbolSelector/20_From_File.htm"
            Return ep
        End Get
    End Property


End Class

Public NotInheritable Class SymbolSelection_FromFile_Input
    Inherits SymbolSelectorInput


    Public Property FilePath As String


    Public Function SymbolsToList() As List(Of String)
        Try
            If System.IO.File.Exists(FilePath) Then
                Return SymbolSelection_FromList_Input.SymbolsToList(System.IO.File.ReadAllText(FilePath))
            Else
                Return New List(Of String)
            End If
        Catch
            Return New List(Of String)
        End Try


    End Function


    ''' <summary>
    ''' Only checks that a path was set. A path to a missing file passes here and then yields an
    ''' empty list from SymbolsToList.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        Errors.Clear()
        MyBase.IsValid()

        If FilePath = Nothing Then Errors.Add("File path not selected.")

        Return Not Errors.HasErrors
    End Function


End Class
