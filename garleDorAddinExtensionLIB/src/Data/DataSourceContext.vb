Namespace Data

    ''' <summary>
    ''' Where data comes from (live, practice, simulation, back-test) and the clock the add-ins see:
    ''' on the live route the current time, on the others the time the host steps through.
    ''' </summary>
    <Serializable()> Public Class DataSourceContext
        Inherits Abstracts.BaseAbstract

        Public Property Route As Addin.AddInDataApplication.EnumDataSourceRoute = Addin.AddInDataApplication.EnumDataSourceRoute.LIVE

        Private _CurrentTime As DateTime
        Public Property CurrentTime As DateTime
            Get
                If Route = Addin.AddInDataApplication.EnumDataSourceRoute.LIVE OrElse _CurrentTime = Nothing Then Return Now
                Return _CurrentTime
            End Get
            Set(value As DateTime)
                _CurrentTime = value
            End Set
        End Property

        Public Property CurrentDayStartTime As DateTime
        Public Property CurrentDayEndTime As DateTime

        Public Overloads Sub CopyFrom(e As DataSourceContext)
            If e Is Nothing Then Exit Sub
            Route = e.Route
            _CurrentTime = e._CurrentTime
            CurrentDayStartTime = e.CurrentDayStartTime
            CurrentDayEndTime = e.CurrentDayEndTime
        End Sub

    End Class

End Namespace
