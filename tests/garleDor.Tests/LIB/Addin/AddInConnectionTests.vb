Imports Xunit

Namespace AddinFramework

    ''' <summary>The part of the program an add-in's data calls reach (Master.Applications.Data).</summary>
    Public Class FakeDataApplication
        ''' <summary>
        ''' Gives a new quote with a fixed last trade of 12.5, so a test can tell that the quote
        ''' came through this class.
        ''' </summary>
        Public Function Quote(Symbol As String) As Global.garleDor.Abstracts.Quote
            Return New Global.garleDor.Abstracts.Quote(Symbol) With {.lastTrade = 12.5D}
        End Function
    End Class

    Public Class FakeApplications
        Public ReadOnly Property Data As New FakeDataApplication
    End Class

    ''' <summary>
    ''' Has no base in common with the program's master and carries only the two members these tests
    ''' make the connection reach.
    ''' </summary>
    Public Class FakeMaster
        Public ReadOnly Property Applications As New FakeApplications
        Public Property DataSourceContext As Global.garleDor.Data.DataSourceContext
    End Class

    ''' <summary>
    ''' Overrides only AddinInfo, so AddinConnection and Now come from SignalBase.
    ''' </summary>
    Friend Class SampleSignal : Inherits Global.garleDor.Addin.SignalBase
        Public Overrides ReadOnly Property AddinInfo As Global.garleDor.Addin.AddinClassInfo
            Get
                Return New Global.garleDor.Addin.AddinClassInfo With {.Title = "Sample"}
            End Get
        End Property
    End Class

    Public Class AddInConnectionTests

        <Fact>
        Public Sub ASolutionReachesTheProgramThroughTheConnectionHandedToItsInput()
            Dim input As New SampleSignalInput
            input.garleDor = New Global.garleDor.Addin.AddInConnection(New FakeMaster)
            ' This SampleSignal is never handed the input, yet its AddinConnection returns the
            ' quote from FakeMaster. Setting the connection on an input makes it reachable from a
            ' solution created afterwards.
            Dim q = New SampleSignal().AddinConnection.Data.Quote("IBM")
            Assert.Equal("IBM", q.symbol)
            Assert.Equal(12.5D, q.lastTrade)
        End Sub

        <Fact>
        Public Sub ASolutionsTimeIsTheBackTestsSimulatedTime()
            Dim master As New FakeMaster
            ' With the BackTest route, the solution's Now reports the context's CurrentTime rather
            ' than the clock.
            master.DataSourceContext = New Global.garleDor.Data.DataSourceContext With {
                .Route = Global.garleDor.Addin.AddInDataApplication.EnumDataSourceRoute.BackTest, .CurrentTime = #1/2/2020 10:30:00 AM#}
            Dim solution As New SampleSignal With {.AddinConnection = New Global.garleDor.Addin.AddInConnection(master)}
            Assert.Equal(#1/2/2020 10:30:00 AM#, solution.Now)
        End Sub

        <Fact>
        Public Sub AFacadeWithoutTheProgramSaysSo()
            ' A connection built on Nothing still constructs. The failure only comes with the
            ' first data call, as an InvalidOperationException.
            Dim c As New Global.garleDor.Addin.AddInConnection(Nothing)
            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() c.Data.Quote("IBM"))
            Assert.Contains("not connected", ex.Message)
        End Sub

    End Class

End Namespace
