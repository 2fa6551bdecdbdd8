' Gate that lets a strategy continue only once price history and a quote for the symbol are both
' ready. GetData keeps a "Primed" flag in the input's session. After the first successful check,
' it returns a positive status straight away without touching the data again.
#Region " Imports "

Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Collections
Imports garleDor.Data
Imports System.ComponentModel.DataAnnotations

#End Region

<Serializable()> _
Public NotInheritable Class DataPrimer

    Inherits StrategyUtilityBase

#Region " Public Overridable "

#Region " ReadOnly Properties "

    ''' <summary>
    ''' Builds a new AddinClassInfo on each read.
    ''' </summary>
    Public Overrides ReadOnly Property AddinInfo() As AddinClassInfo
        Get
            Return New AddinClassInfo With {.Title = "[i] Historical Data Check", _
            .Description = "Ensures historical data is available or halts further processing.", _
            .UniqueGUID = "7A3928A0-2C64-4C77-9E7E-96DFCE097E61", _
            .AddinType = AddinClassInfo.EnumAddinType.Strategy_Utility, _
            .QuickInfoURL = "http://www.addins.example/DataWarehouse/Help/Manual/05_Working_With_Addins/_Strategies/Strategy_Reference/Strategy_Utility/20_Historical_Data_Check.htm", _
            .Version = 2, _
            .Released = New Date(2015, 1, 1)}
        End Get
    End Property

#End Region

#Region " Functions "

    Public Function GetData(e As DataPrimerInput) As StrategyUtilityOutput

        Dim Output As New StrategyUtilityOutput

        ' A missing entry reads as False, so the first call in a session always runs the full
        ' check.
        Dim HasBeenPrimed As Boolean = CBool(e.Session("Primed", False))

        If HasBeenPrimed = True Then

            Output.Add(New StrategyUtilityItemStatus(HasBeenPrimed))

        Else

            If e.IsValid = False Then
                ' Invalid input returns errors only; a generic message is added if the input
                ' supplied none.
                Output.Errors.Clear()
                Output.Errors.Add(e.Errors)
                If Output.Errors.HasErrors() = False Then Output.Errors.Add("Check input")
                Return Output
            End If

            Dim History As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)
            Dim QuoteObject As Quote = e.garleDor.Data.Quote(e.Symbol)

            ' Both must be ready. If either is not, an error is returned and the flag stays unset,
            ' so the next call checks again.
            If History.IsDataReady() = True AndAlso QuoteObject.IsDataReady() = True Then
                Output.Add(New StrategyUtilityItemStatus(True))
                e.Session("Primed") = True
            Else
                Output.Errors.Add("Data not ready.")
            End If

        End If

        Return Output

    End Function

#End Region

#End Region

End Class
