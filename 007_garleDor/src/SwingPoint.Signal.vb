' Marks each bar that IsPivot reports as a swing point, emitting a bearish signal at the bar's
' High for swing highs and a bullish signal at its Low for swing lows. A signal is added only when
' the pivot price lies within the distance bounds of the bar's Close. SwingPointSignal.GetData
' reads its settings from SwingPointInput: Enforce_Directional_Rule picks the pattern search, and
' Minimum_Distance and Maximum_Distance bound the gap. The result passes through Process and
' receives the input's Flag_Color, also when the data is not ready.
Imports garleDor.Addin
Imports garleDor.Abstracts.CommonShared
Imports garleDor.DataHelper
Imports garleDor.Data

<Serializable()> _
Public NotInheritable Class SwingPointSignal
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            Dim _info = New AddinClassInfo
            _info.Title = "[i] Swing Point"
            _info.Description = "Locates bullish and bearish swing points."
            _info.UniqueGUID = "3497F9A7-FEF6-4A7E-914D-1DC000751B25"
            _info.AddinType = AddinClassInfo.EnumAddinType.Indicator
            _info.Released = New Date(2012, 1, 4)
            _info.QuickInfoURL = "http://www.help.example/datawarehouse/help/manual/05_working_with_platform/_strategies/strategy_reference/signals/20_Swing_Point.htm"

            Return _info
        End Get
    End Property

    Public Function GetData(ByVal e As SwingPointInput) As SignalOutput

#Region "Standard Input Validation 1/2"
        Dim _output = New SignalOutput
        If Not e.IsValid Then
            _output.Errors.Clear()
            _output.Errors.Add(e.Errors)
            If Not _output.HasErrors Then _output.Errors.Add("Check input")
            Return _output
        End If
#End Region

        'dynamically measured variable
        Dim _data = e.garleDor.Data.OHLC(e)

        'variable specific validation
        Dim _count As Int32 = _data.Data.Count
        ' Fewer than three bars cannot form even the simple 3-point pattern, so the output carries
        ' only the error.
        If _count <= 0 OrElse _count <= 2 Then
            _output.Errors.Add("Data not ready!")
            GoTo BUILD_SIGNAL
        End If

        Dim _current As HistoricalDataPoint

        ' Every index, including the first and the last, goes to IsPivot together with the whole
        ' list, so the pattern search sees the bars around position k.
        For k = 0 To _count - 1 Step 1

            _current = _data.Data(k)
            ' The directional rule maps to the complex pattern search, and False to the simple
            ' 3-point pattern.
            Dim _pivot_result As SwingPointResult = IsPivot(_data.Data, k, _
                                                            If(e.Enforce_Directional_Rule, SwingPoint.EnumSwingPointSearchType.Complex_Patterns, SwingPoint.EnumSwingPointSearchType.Simple_3_Point_Pattern))
            ' The distance for both swing types is measured from the current bar's Close.
            Dim _compare_price As Decimal = CDec(_current.Close)
            If _pivot_result.IsPivot Then
                ' Only swing highs and swing lows produce signals; any other SwingPointType falls
                ' through without output.
                Select Case _pivot_result.DataPoint.SwingPointType
                    Case SwingPoint.EnumSwingPointType.Swing_High_Point
                        ' Both distance checks must pass for the gap between the pivot's High and
                        ' this bar's Close.
                        If MeetsMaximumDistance(_pivot_result.High, _
                                                _compare_price, _
                                                e.Maximum_Distance) AndAlso _
                            MeetsMinimumDistance(_pivot_result.High, _
                                                 _compare_price, _
                                                 e.Minimum_Distance) Then
                            ' The signal is pinned to the bar's High and date rather than to its
                            ' Close.
                            _output.Data.Add(New SignalOutputItem(_current.High, _current.Date, SignalOutputItem.EnumSignalType.BearishSignal))
                        End If

                    Case SwingPoint.EnumSwingPointType.Swing_Low_Point
                        ' Same two distance checks, applied to the pivot's Low.
                        If MeetsMaximumDistance(_pivot_result.Low, _
                                                _compare_price, _
                                                e.Maximum_Distance) AndAlso _
                            MeetsMinimumDistance(_pivot_result.Low, _
                                                 _compare_price, _
                                                 e.Minimum_Distance) Then
                            _output.Data.Add(New SignalOutputItem(_current.Low, _current.Date, SignalOutputItem.EnumSignalType.BullishSignal))

                        End If

                End Select
            End If

        Next


PROCESS_SIGNAL:

        Process(_output, e)
BUILD_SIGNAL:
        ' Flag_Color is copied after Process, so it is set both on the normal path and after the
        ' data-not-ready jump.
        _output.Flag_Color = e.Flag_Color
        _data = Nothing
        Return _output

    End Function

End Class

<Serializable()> _
Public NotInheritable Class SwingPointInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' Defaults the compare price type to Close; the other settings start at False and zero.
    ''' </summary>
    Public Sub New()
        Price_To_Compare_Distance = EnumQuotePriceType.Close
    End Sub

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies that high swing points end with a bearish bar and low swing points end with a bullish bar.")>
    Public Property Enforce_Directional_Rule As Boolean
        Get
            Return _Enforce_Directional_Rule
        End Get
        Set(ByVal value As Boolean)
            _Enforce_Directional_Rule = value
        End Set
    End Property
    Dim _Enforce_Directional_Rule As Boolean

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the minimum distance away from the swing high or low in currency. Zero denotes not minimum. ")>
    Public Property Minimum_Distance As Decimal
        Get
            Return _Minimum_Distance
        End Get
        Set(value As Decimal)
            _Minimum_Distance = value
        End Set
    End Property
    Dim _Minimum_Distance As Decimal

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the maximum distance away from the swing high or low in currency. Zero denotes not minimum.")>
    Public Property Maximum_Distance As Decimal
        Get
            Return _Maximum_Distance
        End Get
        Set(value As Decimal)
            _Maximum_Distance = value
        End Set
    End Property
    Dim _Maximum_Distance As Decimal

    <System.ComponentModel.DataAnnotations.Display(Description:="Specifies the price type to use when comparing the max or min distance setting.")>
    Public Property Price_To_Compare_Distance As EnumQuotePriceType
        Get
            Return _Price_To_Compare_Distance
        End Get
        Set(value As EnumQuotePriceType)
            _Price_To_Compare_Distance = value
        End Set
    End Property
    Dim _Price_To_Compare_Distance As EnumQuotePriceType

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Abbreviates the settings after the symbol: N is Minimum_Distance, X is
            ' Maximum_Distance and K is the title EnumToTitle gives for the price type, so symbol
            ' ES with distances 0 and 5 begins "ES N(0) X(5)".
            Return String.Format("{0} N({1}) X({2}) K({3})", Symbol, Minimum_Distance, Maximum_Distance, EnumToTitle(Price_To_Compare_Distance)).Trim
        End Get
    End Property

    ''' <summary>
    ''' Returns True whatever the settings.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
