Imports garleDor.Addin

''' <summary>
''' A thin signal: the swing point solution picked on the input does the work.
''' </summary>
<Serializable()>
Public NotInheritable Class Swing_Point_Solutions
    Inherits LocalSignalBase

    ''' <summary>
    ''' A new info object is built on every read, so two reads never return the same reference.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Return New AddinClassInfo() With {.Title = "[i] Swing Point Solutions",
                                              .Description = "Signals buy or sell at the swing points of a technical line or of candlesticks.",
                                              .UniqueGUID = "6B1F2C4E-9D3A-4E57-8C21-5A7E0F3B9D64",
                                              .AddinType = AddinClassInfo.EnumAddinType.Strategy_Signal,
                                              .Released = New Date(2015, 10, 3)}
        End Get
    End Property

    Public Function GetData(e As Swing_Point_Solutions_Input) As SignalOutput
        ' The input's Solution picks the solution input that builds the output, and GetSolution
        ' creates that input on first use.
        Dim o = e.GetSolution.GetData(e)
        ' Process is given the output only after the picked solution has filled it, together with
        ' the wrapper input.
        Process(o, e)
        Return o
    End Function

End Class
