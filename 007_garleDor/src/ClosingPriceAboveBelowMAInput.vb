''' <summary>
''' Holds the settings for a signal that compares candle closes with a moving average taken from a
''' pluggable technical addin, and builds buy or sell signals from them. The input class finds
''' technical addins in its own assembly by reflection and offers the signal-generating ones as a
''' list keyed by GUID. It resolves the selected key, including short numeric codes, to an addin
''' input object cached per key, and shows that object's properties on the data form through
''' property shells and an alternate binding source. AssRef holds the chosen addin descriptor and
''' its input together, and Solution_State saves and restores both as one string. The signal class
''' checks the input, can request extra prior days, loads OHLC bars and the average series, then
''' compares each offset close, shifted vertically, with the average at the same date.
''' </summary>
<Serializable()> _
Public Class ClosingPriceAboveBelowMAInput
    Inherits LocalSignalInputBase
    Implements Interfaces.ICreateCustomDataFormList
    Implements Interfaces.IDataFormAlternateDataBindingSource
    Implements Interfaces.IDataFormGenerateMultipleProperties
    Implements Interfaces.IGenerateDataFormDisplayRules

#Region "Days Back Property"
    ''' <summary>
    ''' When true, ClosingPriceAboveBelowMA.GetData builds extra chart-request instructions from
    ''' Days_Back and Avoid_Weekends before loading data.
    ''' </summary>
    Private _Append_Extended_Days As Boolean
    ''' <summary>
    ''' As a display trigger, this value drives the toggle rule that GetDataFormDisplayRules returns
    ''' for Days_Back and Avoid_Weekends.
    ''' </summary>
    <Attributes.FormSeparator("Advanced")> _
<ComponentModel.DataAnnotations.Display(Description:="Display advanced setting to extend the moving average data prior to beginning data set.")> _
<Attributes.FormDisplayTrigger()> _
    Public Property Append_Extended_Days() As Boolean
        Get
            Return _Append_Extended_Days
        End Get
        Set(ByVal value As Boolean)
            _Append_Extended_Days = value
        End Set
    End Property

<ComponentModel.DataAnnotations.Display(Description:="Avoids week-ends for calculating moving average.")> _
    Public Property Avoid_Weekends As Boolean = True

    Private _Days_Back As Integer = 1
    <ComponentModel.DataAnnotations.Display(Description:="Day to select from current day. Must be 1 or greater. Weekends will be avoided.")> _
    Public Property Days_Back As Integer
        Get
            Return _Days_Back
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative values are clamped, so setting 0 or -3 stores 1; the stored value
            ' becomes MultipleDays_Days_Back on the extra chart request.
            If value < 1 Then
                value = 1
            End If
            _Days_Back = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Holds either a short numeric code or an addin GUID. GetSolution turns values shorter than
    ''' five characters into GUIDs, and the resulting value is the key used in _State and in
    ''' AddinList.
    ''' </summary>
    Private _Moving_Average_Type As String = "3" 'must be defined as string in ascending orders
    ''' <summary>
    ''' Use danger zone settings for determining which type of addins may be exposed to public.
    ''' </summary>
    ''' <value><c>Moving_Average_Type</c> 
    ''' If addins should be UI exposed to public, simply define them in <see cref="DataHelper.MovingAverageList"/> and the addin in the right combination. 
    ''' Addins will automatically be selected based upon the conversion of <see cref="Moving_Average_Type"/> to this enumeration and be loaded.</value>
    <Attributes.GeneratesCustomListOnDataForm()> _
    <Attributes.FormSeparator("Moving Average / Technical Line")> _
    <Attributes.FormDisplayTrigger()> _
       <Attributes.FormDisplayReDrawTrigger()> _
       Public Overridable Property Moving_Average_Type As String
        Get
            Return _Moving_Average_Type
        End Get
        Set(ByVal value As String)
            _Moving_Average_Type = value
        End Set
    End Property

    Private _AssRef As Addin.InputAndAddinReference
    ''' <summary>
    ''' Created on first access, so AddinInfo, Solution_State and GetSolution can use it on a new or
    ''' deserialized instance without checking for Nothing.
    ''' </summary>
    Public ReadOnly Property AssRef As Addin.InputAndAddinReference
        Get
            If _AssRef Is Nothing Then
                _AssRef = New Addin.InputAndAddinReference
            End If
            Return _AssRef
        End Get
    End Property

    <Attributes.HideFormMember()> _
    Public Property Solution_State As String
        Get
            ' Save and LoadFromXMLPart give a string round trip of both the addin descriptor and
            ' its input object; the attribute keeps this off the form.
            Return AssRef.Save.ToString
        End Get
        Set(value As String)
            AssRef.LoadFromXMLPart(value)
        End Set
    End Property

    Private Function GetSolutionObject() As Addin.InputBase
        ' In VB an empty string also equals Nothing, so an empty or unset type falls back to the
        ' GUID of the current AddinInfo.
        If Moving_Average_Type = Nothing Then
            Moving_Average_Type = AddinInfo.UniqueGUID
        End If
        Try
            ' Any exception, or no object returned, yields Nothing, which GetSolution then stores
            ' in _State under the current key.
            Dim o As Addin.InputSuperBase = DataHelper.GetAddinInputObject(AddinInfo)
            If o IsNot Nothing Then Return CType(o, Addin.InputBase)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The getter returns Nothing and the setter ignores its value; the
    ''' DataFormGenerateMulitpleProperties attribute marks this spot as where the form expands the
    ''' selected addin's properties through GenerateMultipleProperties.
    ''' </summary>
    <Attributes.FormSeparator("Solution")> _
    <Attributes.DataFormGenerateMulitpleProperties()> _
    <Attributes.HideSettingFromAddinAutoTitleDisplay()> _
    Public Property Settings_1 As String
        Get
            Return Nothing
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Input objects cached per Moving_Average_Type, so switching to another type and back reuses
    ''' the same object with its edited settings.
    ''' </summary>
    Private _State As New Dictionary(Of String, Addin.InputBase)
    Friend ReadOnly Property GetSolution As Addin.InputBase
        Get
            Try
                ' Discovery must run first, because the code translation and the AddinInfo lookup
                ' below both read Addins.
                CheckAddins()
                If Moving_Average_Type <> Nothing AndAlso Not _State.ContainsKey(Moving_Average_Type) Then
                    'If Moving average type was less than c4
                    If Moving_Average_Type.Length < 5 Then
                        Select Case CType(CInt(Moving_Average_Type), DataHelper.MovingAverageListPlus)
                            Case DataHelper.MovingAverageListPlus.Kalman_Filter
                                Moving_Average_Type = "A4BF977D-B3AC-47D7-AFF9-DA5C7576C2AB"
                            Case DataHelper.MovingAverageListPlus.VWAP
                                Moving_Average_Type = "C4E22BB3-1F47-4878-B2FE-3245E653D653"
                            Case DataHelper.MovingAverageListPlus.Tsf
                                Moving_Average_Type = "7d888952-03c1-4ad5-bea7-89c4c12176fb"
                            Case DataHelper.MovingAverageListPlus.Kama
                                Moving_Average_Type = "c2c3a53a-4eae-4df8-8e17-05b664a9d5f5"
                            Case DataHelper.MovingAverageListPlus.Ema
                                Moving_Average_Type = "0e6bdaa3-3fd9-43fe-85ee-ca9267786f70"
                            Case DataHelper.MovingAverageListPlus.Dema
                                Moving_Average_Type = "366c9348-674e-427b-ada9-9066af8693cf"
                            Case DataHelper.MovingAverageListPlus.Sma
                                Moving_Average_Type = "78c187b3-35e7-4e1d-bede-1097e42433b0"
                            Case DataHelper.MovingAverageListPlus.Wma
                                Moving_Average_Type = "058c5e9b-f40d-46a1-b381-ac4af0761498"
                            ' Unknown codes fall back to the first discovered addin's GUID, or to
                            ' Nothing when discovery found none.
                            Case Else
                                'Set to Fist Addin Available.
                                Moving_Average_Type = Addins.FirstOrDefault?.UniqueGUID
                        End Select
                    End If
                    ' If no addins were found, AddinInfo keeps its old value; if some were found
                    ' but none matches the GUID, AddinInfo becomes Nothing.
                    If Addins.Any Then
                        AddinInfo = Addins.FirstOrDefault(Function(A) A.UniqueGUID = Moving_Average_Type)
                    End If
                    _State.Add(Moving_Average_Type, GetSolutionObject)
                End If
                ' AssRef.Input is replaced only when it is empty or of a different type than the
                ' cached object, so an input of the same type, such as one restored through
                ' Solution_State, is kept with its values.
                If AssRef.Input Is Nothing OrElse Not AssRef.Input.GetType = _State(Moving_Average_Type).GetType Then
                    AssRef.Input = _State(Moving_Average_Type)
                End If
                Return AssRef.Input
            Catch ex As Exception
                ' Any failure, including a missing key in _State, makes callers receive Nothing,
                ' and each caller here checks for it.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Kept on AssRef, so the descriptor is saved and restored together with the input by
    ''' Solution_State.
    ''' </summary>
    Public Property AddinInfo As Addin.AddinClassInfo
        Get
            Return AssRef.Addin
        End Get
        Set(value As Addin.AddinClassInfo)
            AssRef.Addin = value
        End Set
    End Property

    Public Overridable Function CanAddproperty(ByVal p As System.Reflection.PropertyInfo) As Boolean
        ' Skips any addin property whose name and type both match a property of this class, so the
        ' form never shows the same setting twice; Flag_Color and SolutionData are skipped by name
        ' alone.
        If Me.GetType.GetProperties().Any(Function(o) o.Name = p.Name AndAlso o.PropertyType.Equals(p.PropertyType)) Then Return False
        Select Case p.Name
            Case "Flag_Color", "SolutionData"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns one shell per read-write property of the current solution object that CanAddproperty
    ''' accepts, each bound to that object; when no solution can be resolved, the list is empty.
    ''' </summary>
    Public Overridable Function GenerateMultipleProperties(ByVal p As System.Reflection.PropertyInfo) As System.Collections.Generic.List(Of Data.PropertyInfoShell) Implements Interfaces.IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Dim l As New List(Of Data.PropertyInfoShell)
        Dim solution = GetSolution
        If solution Is Nothing Then
            Return l
        End If
        For Each prop In solution.GetType.GetProperties
            If Abstracts.SuperSubBaseAbstract.CanReadWrite(prop) AndAlso CanAddproperty(prop) Then
                l.Add(New Data.PropertyInfoShell(prop, solution))
            End If
        Next
        Return l
    End Function

    Public Overridable Function GetPropertyInfoForCustomDatabinding(ByVal SourceObject As Object, ByVal PropertyName As String) As System.Reflection.PropertyInfo Implements Interfaces.IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        ' Names asked of this instance resolve against this class; any other source object
        ' resolves against the current solution object.
        If SourceObject Is Me Then
            Return GetPropertyInfo(SourceObject, PropertyName)
        Else
            'Here the binding source is from some other object.
            Return Abstracts.SuperSubBaseAbstract.GetPropertyInfo(GetSolution, PropertyName)
        End If
    End Function

    Public Overridable Function GetAlternateDataBindingSource(ByVal p As System.Reflection.PropertyInfo) As Object Implements Interfaces.IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        ' Non-shell properties and shells bound to this instance bind to Me. Shells bound to
        ' another object bind to the solution. For an unbound shell, the solution is used when
        ' this class lacks the name, or when both this class and the solution define it; otherwise
        ' Me is returned.
        If TypeOf p Is Data.PropertyInfoShell AndAlso (CType(p, Data.PropertyInfoShell).SourceObject Is Nothing OrElse CType(p, Data.PropertyInfoShell).SourceObject IsNot Me) Then
            If CType(p, Data.PropertyInfoShell).SourceObject Is Nothing Then
                If GetPropertyInfo(p.Name) Is Nothing Then
                    Return GetSolution
                Else
                    If Abstracts.SuperSubBaseAbstract.GetPropertyInfo(GetSolution, p.Name) IsNot Nothing Then
                        Return GetSolution
                    End If
                End If
            Else
                Return GetSolution
            End If
        End If
        Return Me
    End Function

    <Attributes.FormSeparator("Candle Settings")> _
    <ComponentModel.DataAnnotations.Display(Name:="Candle Offset", Description:="Candles offset from current candles. Zero denotes no offset is applied.")> _
    Public Property Offset As Integer

    <ComponentModel.DataAnnotations.Display(Description:="Amount to vertically offset moving average in money units.")> _
    Public Property Vertical_Offset As Decimal

    ''' <summary>
    ''' Zero means no limit for both distance settings, and both setters turn negative input into 0.
    ''' </summary>
    Private Property _Minimum_Distance_Away As Double = 0
    <ComponentModel.DataAnnotations.Display(Description:="Minimum distance of bar in money units away from moving average. Zero denotes no minimum. Decimals are allowed.")> _
    Public Property Minimum_Distance_Away As Double
        Get
            Return _Minimum_Distance_Away
        End Get
        Set(value As Double)
            If value < 0 Then value = 0
            _Minimum_Distance_Away = value
        End Set
    End Property

    Private Property _Maximum_Distance_Away As Double = 0
    <ComponentModel.DataAnnotations.Display(Description:="Maximum distance of bar in money units away from moving average. Zero denotes no maximum. Decimals are allowed.")> _
    Public Property Maximum_Distance_Away As Double
        Get
            Return _Maximum_Distance_Away
        End Get
        Set(value As Double)
            If value < 0 Then value = 0
            _Maximum_Distance_Away = value
        End Set
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Private _Addins As List(Of Addin.AddinClassInfo)
    ''' <summary>
    ''' Copies of the discovered descriptors, filled in step with AddinList, which holds the GUID
    ''' and title pairs for the dropdown.
    ''' </summary>
    Public ReadOnly Property Addins As List(Of Addin.AddinClassInfo)
        Get
            If _Addins Is Nothing Then
                _Addins = New List(Of Addin.AddinClassInfo)
            End If
            Return _Addins
        End Get
    End Property

    Private _AddinList As List(Of KeyValuePair(Of String, String))
    Public ReadOnly Property AddinList As List(Of KeyValuePair(Of String, String))
        Get
            If _AddinList Is Nothing Then
                _AddinList = New List(Of KeyValuePair(Of String, String))
            End If
            Return _AddinList
        End Get
    End Property

    ''' <summary>
    ''' Provides the dropdown for Moving_Average_Type, the property marked to generate a custom
    ''' list, and runs discovery first so the list is filled.
    ''' </summary>
    Public Function GetCustomDataFormList(ByVal PropertyName As String) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        CheckAddins()
        Return AddinList
    End Function

    Private Sub CheckAddins()
        ' Discovery runs only while AddinList is empty, so it happens once per instance when
        ' something qualifies; if nothing qualifies, every call scans the assembly again.
        If Not AddinList.Any Then
            Dim Ass As System.Reflection.Assembly = Me.GetType.Assembly
            Dim chk As Type = GetType(Addin.TechnicalBase)
            Dim L As Addin.AddinClassInfo
            Dim o As Object = Nothing
            For Each T As Type In Ass.GetTypes
                ' Only public, concrete classes assignable to TechnicalBase are loaded, through
                ' DataHelper.LoadAddin.
                If T.IsClass AndAlso Not T.IsAbstract AndAlso T.IsPublic Then
                    If chk.IsAssignableFrom(T) Then
                        Try
                            o = DataHelper.LoadAddin(Ass, T.FullName)
                            If o IsNot Nothing Then
                                Dim str As String = T.FullName
                                L = CType(o, Interfaces.IAddinClassInfo).AddinInfo
                                If L Is Nothing OrElse o Is Nothing Then Exit Try
                                L.FullNameSpaceClassName = T.FullName
                                ' Takes the text after the equals sign in the second
                                ' comma-separated part of the assembly full name, which in a
                                ' standard assembly name is the Version value.
                                L.Version = T.Assembly.FullName.Split(","c)(1).Split("="c)(1)
                                ' Addins that generate several descriptors pass each one to
                                ' AddinProcessor; any other addin is listed only if its chart type
                                ' is Generate_Signals.
                                If TypeOf o Is Interfaces.IGenerateMulitpleAddins Then
                                    CType(o, Interfaces.IGenerateMulitpleAddins).GetDynamicAddinList.ToList.ForEach(AddressOf AddinProcessor)
                                ElseIf L.ChartType = Addin.AddinClassInfo.EnumChartType.Generate_Signals Then
                                    AddinList.Add(New KeyValuePair(Of String, String)(L.UniqueGUID, L.Title))
                                    Addins.Add(CType(CType(L, Abstracts.SuperSubBaseAbstract).Copy, Addin.AddinClassInfo))
                                End If
                                Tools.ToolSet.Dispose(o)
                            End If
                        Catch
                            ' The loaded instance is disposed on failure as well as on success.
                            Tools.ToolSet.Dispose(o)
                        End Try
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub AddinProcessor(A As Addin.AddinClassInfo)
        If A.ChartType = Addin.AddinClassInfo.EnumChartType.Generate_Signals Then
            AddinList.Add(New KeyValuePair(Of String, String)(A.UniqueGUID, A.Title))
            Addins.Add(CType(CType(A, Abstracts.SuperSubBaseAbstract).Copy, Addin.AddinClassInfo))
        End If
    End Sub

    ''' <summary>
    ''' Only Append_Extended_Days gets a toggle rule tying Days_Back and Avoid_Weekends to its
    ''' value; any other name gets an empty rule.
    ''' </summary>
    Public Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim l = New Rules.DataFormDisplayRule
        Select Case PropertyName
            Case "Append_Extended_Days"
                l.AddToogleType(New List(Of String) From {"Days_Back", "Avoid_Weekends"}, Append_Extended_Days)
        End Select
        Return l
    End Function

    Friend Function Getdata() As Addin.TechnicalOutput
        ' Relies on GetSolution having set AssRef.Input; with no input, or an addin that can't be
        ' loaded, an empty output is returned.
        Dim o As Addin.InputBase = Me.AssRef.Input
        If o Is Nothing Then Return New Addin.TechnicalOutput
        Dim PO = DataHelper.LoadAddin(AssRef.Addin)
        If PO Is Nothing Then Return New Addin.TechnicalOutput
        ' The input receives this instance's settings and connection before the addin runs, so the
        ' average is computed for the same chart request.
        o.CopyFrom(Me)
        o.ConnectFrom(Me)
        If TypeOf o Is Addin.InputIndicatorBase Then CType(o, Addin.InputIndicatorBase).AdditionalChartRequestInstructions = AdditionalChartRequestInstructions

        ' For GenericTechnicalLoader, the Tag of the chosen descriptor is copied across so the
        ' loaded addin works with the same tag.
        If TypeOf PO Is GenericTechnicalLoader Then CType(PO, GenericTechnicalLoader).AddinInfo.Tag = AssRef.Addin.Tag

        Return PO.GetData(o)
    End Function

    Sub SetPropertyValue(ByVal PropertyName As String, ByVal Value As Object) Implements Interfaces.IDataFormGenerateMultipleProperties.SetPropertyValue
        ' Names that this class defines are set here; any other name goes to the solution object,
        ' and is skipped when there is none.
        If GetPropertyInfo(PropertyName) Is Nothing Then
            GetSolution?.SetPropertyByName(PropertyName, Value)
        Else
            SetPropertyByName(PropertyName, Value)
        End If
    End Sub
End Class

<Serializable()> _
Public NotInheritable Class ClosingPriceAboveBelowMA
    Inherits LocalSignalBase

    Public Overrides ReadOnly Property AddinInfo() As Addin.AddinClassInfo
        Get
            ' A new descriptor is built on each read.
            Dim Info As New Addin.AddinClassInfo With {.Title = "[i] Closing Price Above / Below Moving Average",
                 .Description = "Provides buy /sell signals when candle closing price is above or below selected moving average."}
            Info.UniqueGUID = "25AAEBCC-5728-450D-8F1B-651B9D89DE35"
            Info.AddinType = Addin.AddinClassInfo.EnumAddinType.Helper_Add_In
            Info.Released = New Date(2013, 1, 15)
            Info.QuickInfoURL = "http://docs.example/Help/Manual/Strategies/Strategy_Reference/Signals/20_Closing_Price_Above__Below_Moving_Average.htm"
            Return Info
        End Get
    End Property

    Public Function GetData(ByVal e As ClosingPriceAboveBelowMAInput) As Addin.SignalOutput
        Dim o As New Addin.SignalOutput
        ' On invalid input, the input's errors are copied into the output, and a generic message
        ' is added when they hold none.
        If Not e.IsValid Then
            With o
                .Errors.Clear()
                .Errors.Add(e.Errors)
                If Not .Errors.HasErrors Then .Errors.Add("Check input")
            End With
            Return o
        End If
        If e.Append_Extended_Days Then
            Dim IntraDayCorrection = [Now]()
            ' With a bar time span, the extra request ends at the intraday start of the chart end
            ' date; with no time span, it ends at the current time.
            If e.Time_Span <> Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.None Then
                IntraDayCorrection = Abstracts.MarketMath.IntraDayStartTime(e.Chart_DateEnd)
            End If
            e.AdditionalChartRequestInstructions = New Data.HistoricalQuoteDataRequest
            e.AdditionalChartRequestInstructions.RequiresMultipleDays = True
            e.AdditionalChartRequestInstructions.Avoid_Weekends = e.Avoid_Weekends
            e.AdditionalChartRequestInstructions.MultipleDays_Days_Back = e.Days_Back
            e.AdditionalChartRequestInstructions.MultipleDays_DaysType = Data.HistoricalQuoteDataRequest.EnumMultipleDays_DaysType.Days
            e.AdditionalChartRequestInstructions.EndTime = IntraDayCorrection
        End If
        Dim T As Data.HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        ' At least Offset + 1 bars are needed; otherwise the output carries only the not-ready
        ' error.
        If T.Data.Count > e.Offset Then
            Dim Date1 As Date
            Dim MAData = e.Getdata
            If Not MAData.Data.Any Then
                o.Errors.Add("No data")
                Return o
            End If
            ' Only the first series of the moving average output is compared.
            Dim title = MAData.Data(0) 'gets created series name
            Dim PriceFinal As Decimal
            Dim CandleOffset As Integer = e.Offset
            If T.Data.Count > CandleOffset Then
                ' Each bar at Index is paired with the bar CandleOffset positions earlier: the
                ' signal is placed on the later bar but uses the earlier bar's date and close.
                ' With offset 2, bar 5 is judged by bar 3's close against the average at bar 3's
                ' date.
                For Index As Integer = CandleOffset To T.Data.Count - 1
                    Dim Bar = T.Data.ElementAtOrDefault(Index)
                    Dim BarOffset = T.Data.ElementAtOrDefault(Index - CandleOffset)
                    If BarOffset IsNot Nothing Then
                        If Bar IsNot Nothing Then
                            Date1 = BarOffset.Date
                            Dim MASingle = (From i In title.Data Where i IsNot Nothing AndAlso i.Date = Date1).FirstOrDefault
                            ' Dates with no average, or with an average of zero or less, give no
                            ' signal.
                            If MASingle IsNot Nothing AndAlso MASingle.Value > 0 Then
                                ' Example: a close of 10.00 with a Vertical_Offset of 0.50 gives
                                ' 10.50; against an average of 10.20 that is a buy if both
                                ' distance checks pass, and an equal price gives no signal.
                                PriceFinal = CDec(BarOffset.Close + e.Vertical_Offset)
                                If DataHelper.MeetsMaximumDistance(MASingle.Value, PriceFinal, e.Maximum_Distance_Away) AndAlso DataHelper.MeetsMinimumDistance(MASingle.Value, PriceFinal, e.Minimum_Distance_Away) Then
                                    If PriceFinal > MASingle.Value Then
                                        o.Data.Add(New Addin.SignalOutputItem(Bar, Addin.SignalOutputItem.EnumSignalType.Buy))
                                    ElseIf PriceFinal < MASingle.Value Then
                                        o.Data.Add(New Addin.SignalOutputItem(Bar, Addin.SignalOutputItem.EnumSignalType.Sell))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' Process receives the output and the input only on the path where enough bars were
            ' present.
            Process(o, e)
        Else
            o.Errors.Add("Data not ready!")
        End If
        Return o
    End Function
End Class
