' Scans historical candles for one stored chart pattern and flags each bar whose trailing window
' matches it. GetDynamicAddinList builds one descriptor per embedded resource whose name contains
' "ids_ChartPattern" and keeps that pattern's XML in Tag. InitiateAddinInfo copies a chosen
' descriptor into this loader, and GetData rebuilds the pattern from Tag. CompareSelection turns
' each window into a normalized graph and scores it against the pattern with ChartPattern.Check.
Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Data
Imports System.Drawing
Imports System.Xml.Linq


<Serializable>
Public Class GenericChartPatternLoader
    Inherits Addin.ChartPatternBase
    Implements IGenerateMulitpleAddins
    Private _AddinInfo As Addin.AddinClassInfo
    Protected AddinBaseName As String = ""
    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            ' Tag starts empty. GetData parses the pattern XML from Tag, which holds pattern XML
            ' only after a descriptor from GetDynamicAddinList is copied in.
            If Me._AddinInfo Is Nothing Then
                Me._AddinInfo = New Addin.AddinClassInfo
                With Me._AddinInfo
                    .Title = "GenericChartPatternIndicator"
                    .Description = "Loads other chart pattern addins"
                    .UniqueGUID = "5332D3BC-AEB7-4EDD-9616-DB1CD0D99CFD"
                    .Tag = ""
                End With
            End If
            Return Me._AddinInfo
        End Get
    End Property

    Public Function GetData(e As GenericChartPatternInput) As Addin.ChartPatternOutput

        Dim output As New Addin.ChartPatternOutput
        Dim h As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
        ' Needs strictly more candles than size plus shift. For example, size 14 and shift 0 need
        ' at least 15 candles.
        If h.Data.Count > e.Selection_Shift + e.Selection_Window_Size Then
            Dim pattern = New ChartPattern
            pattern.LoadFromXMLPart(Me.AddinInfo.Tag)
            output = Me.GetPatterns(e, h, pattern)
            output.Flag_Color = e.Flag_Color


        Else
            output.Errors.Add("Data not ready!")
        End If
        Return output
    End Function
    Protected Function GetPatterns(e As GenericChartPatternInput, h As HistoricalDataPointChain, pattern As ChartPattern) As Addin.ChartPatternOutput
        Dim output As New Addin.ChartPatternOutput

        Dim End_P As Integer = h.Data.Count - 1
        ' Index of the first bar with a full window behind it. The loop then slides one bar at a
        ' time up to the last candle.
        Dim Start_P As Integer = e.Selection_Window_Size + e.Selection_Shift - 1
        Dim req_hint = e.RequestHint
        For i As Integer = Start_P To End_P
            ' For example, size 14, shift 2 and i 20 give Start_P 15, skip 5 and take 14, so the
            ' window covers candles 5 to 18.
            Dim tmp_h = h.Data.Skip(i - (e.Selection_Window_Size + e.Selection_Shift - 1)).Take(e.Selection_Window_Size).ToList
            If CompareSelection(tmp_h, pattern, e) Then
                ' The flagged point is bar i itself, not the last candle of the window.
                output.Data.Add(New Addin.ChartPatternOutputItem(h.Data(i)))
            End If
        Next
        Return output
    End Function
    Private Function CompareSelection(A As List(Of HistoricalDataPoint), B As ChartPattern, C As GenericChartPatternInput) As Boolean
        Dim Candidate As ChartPattern
        Dim d = DataHelper.NormalizeFromDataPoint(A, C.Price_Point_Type, True).Points
        ' Normalized coordinates are scaled by 100 into PointF values to build the candidate
        ' graph.
        Candidate = ChartPattern.CreateGraph(d.Select(Function(o) New PointF(CSng(o.X * 100), CSng(o.Y * 100))).ToList)

        Candidate.Save.ToString()

        Candidate.Process()

        B.Process()

        Dim tol = ChartPattern.Check(B, Candidate)
        Console.WriteLine($"{A.Last.Date.ToShortTimeString} Node Count {Candidate.Nodes.Count} , Tol : {tol} ")
        ' Higher Check scores count as matches, using a strict greater-than against the tolerance.
        Return (tol > C.Comparison_Tolerance)
    End Function
    Public Overridable Function GetDynamicAddinList() As System.Collections.Generic.List(Of Addin.AddinClassInfo) Implements Interfaces.IGenerateMulitpleAddins.GetDynamicAddinList
        Dim output As New List(Of garleDor.Addin.AddinClassInfo)

        Dim resourceNames As String() = Me.GetType().Assembly.GetManifestResourceNames()
        ' Matches by substring, so any manifest resource whose name contains the marker is parsed
        ' as pattern XML.
        Dim toLoad = resourceNames.Where(Function(n) n.Contains("ids_ChartPattern")).ToList


        Dim ad As garleDor.Addin.AddinClassInfo
        Dim stPt As String
        Dim pattern As New ChartPattern
        For Each f In toLoad
            pattern = New ChartPattern
            ad = New garleDor.Addin.AddinClassInfo
            stPt = garleDor.Tools.ToolSet.LoadXML(f, Me.GetType.Assembly).ToString
            pattern.LoadFromXMLPart(stPt)
            ad.CopyFrom(pattern.Addin)
            ' Tag carries the whole pattern XML, which GetData later passes to LoadFromXMLPart.
            ad.Tag = stPt
            output.Add(ad)
        Next

        Return output
    End Function

    Public Overridable Sub InitiateAddinInfo(e As Addin.AddinClassInfo) Implements Interfaces.IGenerateMulitpleAddins.InitiateAddinInfo
        ' Reading AddinInfo first creates the default descriptor, which the chosen entry's values
        ' are then copied into.
        Me.AddinInfo.CopyFrom(e)
    End Sub
End Class
