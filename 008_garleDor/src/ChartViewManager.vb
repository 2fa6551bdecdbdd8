''' <summary>
''' Chart ViewModel
''' </summary>
''' <remarks>Database Model : GLOBAL</remarks>
<Serializable()>
Public NotInheritable Class ChartViewManager
    Inherits Data.HistoricalQuoteDataRequest
    Implements IDisposable


#Region " Events "

    ''' <summary>
    ''' The event handler lists are marked NonSerialized, so subscribers are not serialized with the
    ''' request and a deserialized instance starts with no listeners.
    ''' </summary>
    <NonSerialized()> Friend Event OnClear()
    <NonSerialized()> Friend Event OnCollectionChange()
    <NonSerialized()> Friend Event AfterAttachChart1Data()
    <NonSerialized()> Public Event AfterReleaseAllChartData()

    <NonSerialized()> Public Event OnLoadConfiguration()
    <NonSerialized()> Public Event OnLoadChart()
    <NonSerialized()> Public Event OnConfigurationChanged()
    <NonSerialized()> Public Event OnChartTypeChanged(value As Data.HistQuoteDataBaseRequest.EnumChartTypes)
    <NonSerialized()> Public Event OnChartTimeSpanChanged(value As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan)
    <NonSerialized()> Public Event OnIntervalChange(value As Data.HistQuoteDataBaseRequest.EnumBarInterval)
#End Region

    ''' <summary>
    ''' Takes the starting Interval and Time_Span as the baseline, so the first
    ''' NormalizeIntervalAndTimeSpan call reports only values that the base normalization actually
    ''' changes.
    ''' </summary>
    Public Sub New()
        RememberIntervalAndTimeSpan()
    End Sub

    ''' <summary>
    ''' The interval and time span the chart was built or last normalized with; NormalizeIntervalAndTimeSpan
    ''' raises OnIntervalChange and OnChartTimeSpanChanged against them.
    ''' </summary>
    <NonSerialized()> Private _NormalizedInterval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <NonSerialized()> Private _NormalizedTimeSpan As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Private Sub RememberIntervalAndTimeSpan()
        _NormalizedInterval = Interval
        _NormalizedTimeSpan = Time_Span
    End Sub

    ''' <summary>
    ''' Fits the interval to the time span (the request's own rule), then tells the listeners which
    ''' of the two changed since the last call.
    ''' </summary>
    Public Overrides Sub NormalizeIntervalAndTimeSpan()
        ' The base call runs first, so the comparisons below see the fitted values and not the
        ' ones a caller just assigned.
        MyBase.NormalizeIntervalAndTimeSpan()

        ' Both flags are read before the baseline is refreshed. The refresh comes before either
        ' event, so a handler that normalizes again finds no difference and raises nothing more.
        ' If only the interval was adjusted, only OnIntervalChange fires. When both change, the
        ' time-span event comes first.
        Dim timeSpanChanged As Boolean = Time_Span <> _NormalizedTimeSpan
        Dim intervalChanged As Boolean = Interval <> _NormalizedInterval
        RememberIntervalAndTimeSpan()
        If timeSpanChanged Then RaiseEvent OnChartTimeSpanChanged(Time_Span)
        If intervalChanged Then RaiseEvent OnIntervalChange(Interval)
    End Sub

    Public Overrides Function Copy() As Object
        Return CopyUsingXML()
    End Function

    <ComponentModel.Bindable(True)>
    Public Property Configuration As New ChartViewConfiguration

    ''' <summary>
    ''' Displayed Quote symbol only if one Quote is displayed.
    ''' </summary>
    <ComponentModel.Bindable(True)>
    Public Property ShowQuoteSymbolOnChart As Windows.Visibility

    ''' <summary>
    ''' Each assignment raises OnConfigurationChanged, even when the new value equals the old one.
    ''' </summary>
    Public Property ShowBuySellsOrders As Boolean
        Get
            Return _ShowBuySellsOrders
        End Get
        Set(value As Boolean)
            _ShowBuySellsOrders = value
            RaiseEvent OnConfigurationChanged()
        End Set
    End Property

    Public Property ShowProfitIndicatorOrders As Boolean
        Get
            Return _ShowProfitIndicatorOrders
        End Get
        Set(value As Boolean)
            _ShowProfitIndicatorOrders = value
            RaiseEvent OnConfigurationChanged()
        End Set
    End Property

    Property MainChartType As Data.HistQuoteDataBaseRequest.EnumChartTypes
        Get
            Return _MainChartType
        End Get
        Set(value As Data.HistQuoteDataBaseRequest.EnumChartTypes)
            ' NotifyChange runs before OnChartTypeChanged, and both fire even when the type is
            ' unchanged.
            _MainChartType = value
            NotifyChange("MainChartType")
            RaiseEvent OnChartTypeChanged(value)
        End Set
    End Property


    ''' <summary>
    ''' True only while the OnLoadConfiguration handlers run inside LoadConfiguration, so those
    ''' handlers can tell a restore apart from other changes.
    ''' </summary>
    Friend IsLoadConfiguration As Boolean

    Private _ShowProfitIndicatorOrders As Boolean = True
    Private _ShowBuySellsOrders As Boolean = True

    Friend IsLoading As Boolean

    Friend Sub LoadChart()
        RaiseEvent OnLoadChart()
    End Sub

    ''' <summary>
    ''' Configuration handlers run first, then OnLoadChart, so the chart is built with the restored
    ''' settings.
    ''' </summary>
    Friend Sub LoadConfiguration()
        IsLoadConfiguration = True
        RaiseEvent OnLoadConfiguration()
        IsLoadConfiguration = False
        LoadChart()
    End Sub

    ''' <summary>
    ''' Listeners get OnClear before OnCollectionChange.
    ''' </summary>
    Friend Sub Clear()
        RaiseEvent OnClear()
        RaiseEvent OnCollectionChange()
    End Sub


    ''' <summary>
    ''' Clears the chart and does nothing else.
    ''' </summary>
    Friend Sub LoadDefaultLayout()
        Clear()


    End Sub

    ''' <summary>
    ''' The baseline is reset right after the base load, so restored interval and time-span values
    ''' are not reported as changes. Old content is cleared before the "Config" element is read.
    ''' Save writes the configuration under that same key.
    ''' </summary>
    Public Overrides Sub Load(e As Xml.Linq.XElement)
        MyBase.Load(e)
        RememberIntervalAndTimeSpan()
        Clear()
        Configuration.LoadByKey(e, "Config")

        LoadConfiguration()

    End Sub

    Public Overrides Function Save() As Xml.Linq.XElement
        Dim e As Xml.Linq.XElement = MyBase.Save()

        Configuration.SaveToByKey(e, "Config")


        Return e

    End Function

    ''' <summary>
    ''' Only notifies listeners. The release work is left to the handlers of
    ''' AfterReleaseAllChartData.
    ''' </summary>
    Friend Sub ReleaseAllChartData()

        RaiseEvent AfterReleaseAllChartData()

    End Sub

#Region " IDisposable Support "
    ' Suivre les appels redondants
    Private disposedValue As Boolean

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        ' A second Dispose call finds disposedValue set and raises no events.
        If Not Me.disposedValue Then
            If disposing Then
                ' Chart data is released before the clear events fire.
                Me.ReleaseAllChartData()

                Me.Clear()
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Placez le code de nettoyage avec Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' Raises OnLoadChart again without reloading the configuration.
    ''' </summary>
    Public Sub RefreshChart()
        Me.LoadChart()
    End Sub

    ''' <summary>
    ''' A new instance starts as Candlestick. This initializer sets the backing value directly, so
    ''' it raises neither NotifyChange nor OnChartTypeChanged.
    ''' </summary>
    Private Property _MainChartType As Data.HistQuoteDataBaseRequest.EnumChartTypes = Data.HistQuoteDataBaseRequest.EnumChartTypes.Candlestick

End Class
