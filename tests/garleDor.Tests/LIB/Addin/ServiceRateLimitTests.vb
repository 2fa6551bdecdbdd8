Imports garleDor.Provider
Imports Xunit

Namespace AddinFramework

    ' The polling engine's worker asks each service of a map CanExecute in turn, runs the due ones,
    ' and ends each round (and an error's pause) with the map's SleepIfRequired.
    Public Class ServiceRateLimitTests

        <Fact>
        Public Sub AServiceThatIsNotDueIsPassedOverAtOnce()
            Dim daily As New CustomProviderServicesMapDetail("1", 1) With {.RateLimit = TimeSpan.FromDays(1)}
            daily.StartIfNotRunning()
            Assert.True(daily.CanExecute)
            Dim watch = Stopwatch.StartNew
            Assert.False(daily.CanExecute)
            Assert.InRange(watch.ElapsedMilliseconds, 0, 500)
        End Sub

        <Fact>
        Public Sub AMapKeepsItsOwnRateLimitAfterASuccess()
            Dim map As New ProviderServicesMap With {.RateLimit = TimeSpan.FromMilliseconds(200), .RateLimitMin = TimeSpan.FromMilliseconds(50)}
            map.Services.Add(New CustomProviderServicesMapDetail("1", 1) With {.RateLimit = TimeSpan.FromDays(1)})
            Assert.False(map.Services(0).RequiresSleep(ProviderDataResponseStatus.EnumResponseStatus.OK))
            Dim watch = Stopwatch.StartNew
            map.SleepIfRequired(Nothing)
            Assert.InRange(watch.ElapsedMilliseconds, 190, 2000)
            ' An error's pause is the map's too: the day-long service is passed over until due.
            watch.Restart()
            map.SleepIfRequired(map.Services(0))
            Assert.InRange(watch.ElapsedMilliseconds, 190, 2000)
        End Sub

    End Class

End Namespace
