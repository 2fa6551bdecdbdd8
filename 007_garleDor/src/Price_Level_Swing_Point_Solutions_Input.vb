' Computes one price level from the signals of another signal add-in chosen by the user, and
' exposes that add-in's own input settings on the same data form. The chosen solution is found by
' matching SolutionGUID_PLS against the UniqueGUID of the loaded SignalBase add-ins. Its input is
' cached per GUID in _State, and AddinReference is repointed to the active entry each time
' GetSolution is read. GetData pushes this input's state into the solution input, runs the add-in,
' and passes the resulting signals to GetLevel. GetLevel filters, trims and rule-checks the
' signals, selects prices either from a window of signals or from candles between two target
' dates, and averages them into a single level drawn with Price_Level_Pen.
Imports garleDor.Abstracts
Imports garleDor.Data
Imports garleDor.Enums
Imports garleDor.Addin
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Interfaces
Imports TicTacTec.TA.Library
Imports System.Xml.Linq
Imports garleDor.Attributes
Imports garleDor.Rules

<Serializable>
Public Class Price_Level_Swing_Point_Solutions_Input
    Inherits LocalPriceLevelInputBase
    Implements ICreateCustomDataFormList
    Implements IDataFormGenerateMultipleProperties
    Implements IHistoricalDataWindowSelection
    Implements IGenerateDataFormDisplayRules
    Implements IDataFormAlternateDataBindingSource

    ''' <summary>
    ''' Checked in GetLevel against the direction of the last signal left after filtering and
    ''' trimming. The check itself is done by IsTargetRulesMet.
    ''' </summary>
    Public Enum EnumTarget_Rules
        No_Rules
        End_Target_Must_Be_Last
        Start_Target_Must_Be_Last
    End Enum
    ''' <summary>
    ''' When not None, GetLevel removes every signal of this direction from the end of the list
    ''' until a signal of the other direction is last.
    ''' </summary>
    Public Enum EnumSignalTrimming
        None
        Bullish
        Bearish
    End Enum
    ''' <summary>
    ''' Use_Selection_Window averages the selected signal points themselves.
    ''' Use_Start_and_End_Targets averages historical candles between two target dates.
    ''' GetDataFormDisplayRules also uses this value to switch which form fields apply.
    ''' </summary>
    Public Enum EnumSignalSelectionStyle
        Use_Selection_Window
        Use_Start_and_End_Targets
    End Enum
    ''' <summary>
    ''' FindEndDate turns each value into a date. Candle values take the date from the historical
    ''' chain and signal values take it from the filtered signal list.
    ''' EnumStartEndTargets2SignalOutputItemEnumSignalType maps the candle values to None, because
    ''' their names contain neither "bull" nor "bear".
    ''' </summary>
    Public Enum EnumStartEndTargets
        Last_Candle
        First_Candle
        Last_Bullish_Signal
        Last_Bearish_Signal
        First_Bullish_Signal
        First_Bearish_Signal
    End Enum

    Public Enum EnumFinal_Point_Selection
        All_Points
        Highest_Price
        Lowest_Price
        Mid_Price
    End Enum

    Private _Interval As HistQuoteDataBaseRequest.EnumBarInterval
    Private _Symbol As String
    Private _Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan

    <HideFormMember()> Public Overrides Property Interval As HistQuoteDataBaseRequest.EnumBarInterval
        Get
            ' Refreshes the local copy from the solution input. When GetSolution is Nothing or is
            ' not an InputIndicatorBase, the exception is swallowed and the last stored value is
            ' returned.
            Try : _Interval = CType(GetSolution, InputIndicatorBase).Interval : Catch ee As Exception : End Try
            Return _Interval
        End Get
        Set(value As HistQuoteDataBaseRequest.EnumBarInterval)
            ' The value is stored locally first, so it is kept even when no solution input can be
            ' resolved to receive it.
            _Interval = value
            Try
                CType(GetSolution, InputIndicatorBase).Interval = value
            Catch ee As Exception
            End Try
        End Set
    End Property

    <HideFormMember()> Public Overrides Property Symbol As String
        Get
            ' Same forwarding pattern as Interval, but it casts to InputBase rather than
            ' InputIndicatorBase.
            Try : _Symbol = CType(GetSolution, InputBase).Symbol : Catch ee As Exception : End Try
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value : Try : CType(GetSolution, InputBase).Symbol = value : Catch ee As Exception : End Try
        End Set
    End Property

    <HideFormMember()> Public Overrides Property Time_Span As HistQuoteDataBaseRequest.EnumBarTimeSpan
        Get
            Try : _Time_Span = CType(GetSolution, InputIndicatorBase).Time_Span : Catch ee As Exception : End Try
            Return _Time_Span
        End Get
        Set(value As HistQuoteDataBaseRequest.EnumBarTimeSpan)
            _Time_Span = value : Try : CType(GetSolution, InputIndicatorBase).Time_Span = value : Catch ee As Exception : End Try
        End Set
    End Property

    ''' <summary>
    ''' This is the solution preselected until the user picks another. GetSolution compares it with
    ''' the UniqueGUID of each loaded signal add-in.
    ''' </summary>
    Private _SolutionGUID_PLS As String = "0D9D236C-AAA6-430B-94AB-4B896DDFA42D"
    ''' <summary>
    ''' The form list for this property comes from GetCustomDataFormList, with the GUID as key and
    ''' the add-in title as display text. Changing the value makes the next GetSolution call switch
    ''' to, or create, the _State entry for the new GUID.
    ''' </summary>
    <GeneratesCustomListOnDataFormAttribute()>
    <HideSettingFromAddinAutoTitleDisplay()>
    <FormDisplayReDrawTrigger()>
    <Display(Name:="Signal Solution", Order:=-10000)>
    Public Property SolutionGUID_PLS As String
        Get
            Return _SolutionGUID_PLS
        End Get
        Set(value As String)
            _SolutionGUID_PLS = value
        End Set
    End Property

    Private _Price_Level_Selection_Style As EnumSignalSelectionStyle
    ''' <summary>
    ''' GetDataFormDisplayRules reacts to this property's name, showing either the window settings
    ''' or the target settings.
    ''' </summary>
    <FormSeparator("Selection")>
    <Display(Name:="Selection Style", Description:="Determines how the signals should be selected and evaluated.", Order:=-9995)> <FormDisplayTrigger()>
    Public Property Price_Level_Selection_Style As EnumSignalSelectionStyle
        Get
            Return _Price_Level_Selection_Style
        End Get
        Set(value As EnumSignalSelectionStyle)
            _Price_Level_Selection_Style = value
        End Set
    End Property

    Private _Price_Level_Target_Rules As EnumTarget_Rules
    ''' <summary>
    ''' GetLevel reads this only when it is not No_Rules. No_Rules is the enum's first member and so
    ''' the default.
    ''' </summary>
    <Display(Name:="Target Rules ", Description:="Specifies the rules that determine if signal pattern is valid.", Order:=-9995)>
    Public Property Price_Level_Target_Rules As EnumTarget_Rules
        Get
            Return _Price_Level_Target_Rules
        End Get
        Set(value As EnumTarget_Rules)
            _Price_Level_Target_Rules = value
        End Set
    End Property

    ''' <summary>
    ''' The defaults span from the last bearish signal to the last bullish signal.
    ''' </summary>
    Private _Price_Level_Start_Target As EnumStartEndTargets = EnumStartEndTargets.Last_Bearish_Signal
    <Display(Name:="Start Target", Description:="Selects date time window based on target.", Order:=-9994)>
    Public Property Price_Level_Start_Target As EnumStartEndTargets
        Get
            Return _Price_Level_Start_Target
        End Get
        Set(value As EnumStartEndTargets)
            _Price_Level_Start_Target = value
        End Set
    End Property

    Private _Price_Level_End_Target As EnumStartEndTargets = EnumStartEndTargets.Last_Bullish_Signal
    <Display(Name:="End Target", Description:="Selects date time window based on target.", Order:=-9993)>
    Public Property Price_Level_End_Target As EnumStartEndTargets
        Get
            Return _Price_Level_End_Target
        End Get
        Set(value As EnumStartEndTargets)
            _Price_Level_End_Target = value
        End Set
    End Property

    Private _Price_Level_Minimum_Count As Integer = 0
    ''' <summary>
    ''' Negative values are clamped to 0. Zero passes False as the last argument of
    ''' DataHelper.GetSelectionData. GetData requires at least Selection_Window_Size +
    ''' Selection_Shift signals; with size 5 and shift 2, at least 7 are needed.
    ''' </summary>
    <Display(Name:="Selection Window", Description:="Specifies the size of the amount of signals. Zero denotes all will be selected", Order:=-9989)>
    Public Property Selection_Window_Size As Integer Implements IHistoricalDataWindowSelection.Selection_Window_Size
        Get
            Return _Price_Level_Minimum_Count
        End Get
        Set(value As Integer)
            If value < 0 Then
                value = 0
            End If
            _Price_Level_Minimum_Count = value
        End Set
    End Property

    Private _Price_Level_Skip As Integer = 0
    ''' <summary>
    ''' Negative values are clamped to 0. The value is added to the window size in GetData's
    ''' minimum-count check.
    ''' </summary>
    <Display(Name:="Selection Offset", Description:="Specifies the amount to shift the candle selection in the past from the current candle.", Order:=-9988)>
    Public Property Selection_Shift As Integer Implements IHistoricalDataWindowSelection.Selection_Shift
        Get
            Return _Price_Level_Skip
        End Get
        Set(value As Integer)
            If value < 0 Then
                value = 0
            End If
            _Price_Level_Skip = value
        End Set
    End Property

    ''' <summary>
    ''' New on an enum yields its zero value, so trimming starts as None.
    ''' </summary>
    Private _Price_Level_Trimming As New EnumSignalTrimming
    <Display(Name:="Trimming", Description:="Specifies how signals are trimmed prior to selection.", Order:=-9987)>
    Public Property Price_Level_Trimming As EnumSignalTrimming
        Get
            Return _Price_Level_Trimming
        End Get
        Set(value As EnumSignalTrimming)
            _Price_Level_Trimming = value
        End Set
    End Property

    ''' <summary>
    ''' Selects which price each chosen point or candle contributes, read through GetPricePointValue
    ''' in GetLevel.
    ''' </summary>
    Private _Price_Level_Candle_Price As HistoricalDataPoint.EnumPricePointType = HistoricalDataPoint.EnumPricePointType.Close
    <FormDisplayTrigger()>
    <FormSeparator("Observation & Calculation")>
    <Display(Name:="Candle Price", Description:="Specifies selected candles price properties.", Order:=-9979)>
    Public Property Price_Level_Candle_Price As HistoricalDataPoint.EnumPricePointType
        Get
            Return _Price_Level_Candle_Price
        End Get
        Set(value As HistoricalDataPoint.EnumPricePointType)
            _Price_Level_Candle_Price = value
        End Set
    End Property

    ''' <summary>
    ''' GetLevel copies this pen onto the output. CanIncludeProperty also lets a solution property
    ''' with this exact name through to the form.
    ''' </summary>
    <Display(Name:="Price Level Pen", Description:="Specifies the pen the price level is drawn with.", Order:=-9950)>
    Public Property Price_Level_Pen As Pen = GetDefaultPen()

    ''' <summary>
    ''' Passed to DataHelper.CalcAverage to reduce the selected prices to one value.
    ''' </summary>
    Private _Price_Level_Calculation_Type As EnumMathAverageType = EnumMathAverageType.Median
    <Display(Name:="Calculation Type", Description:="Specifies final price selection is determined mathematically.", Order:=-9960)>
    Public Property Price_Level_Calculation_Type As EnumMathAverageType
        Get
            Return _Price_Level_Calculation_Type
        End Get
        Set(value As EnumMathAverageType)
            _Price_Level_Calculation_Type = value
        End Set
    End Property

    ''' <summary>
    ''' When this is Either, no filtering happens. Otherwise IsInFilter keeps only signals of the
    ''' matching direction.
    ''' </summary>
    Private _Price_Level_Section_Type_Filter As New DataHelper.BullBearBehavior3OptionAny
    <Display(Description:="Specifies signal type to include in selection.", Order:=-9959)>
    Public Property Price_Level_Section_Type_Filter As DataHelper.BullBearBehavior3OptionAny
        Get
            Return _Price_Level_Section_Type_Filter
        End Get
        Set(value As DataHelper.BullBearBehavior3OptionAny)
            _Price_Level_Section_Type_Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Created lazily by AddinReference. GetSolution replaces it with the cached _State entry of
    ''' the active solution.
    ''' </summary>
    Private _AddinReference As InputAndAddinReference

    ''' <summary>
    ''' Persists the selected add-in and its input as text. The getter serialises AddinReference
    ''' through Save, and the setter loads AddinReference back from that text. CanAddproperty also
    ''' rejects this name.
    ''' </summary>
    <HideFormMember()>
    <FormSeparator("Solution")>
    <HideSettingFromAddinAutoTitleDisplay()>
    <DataFormGenerateMulitpleProperties()>
    Public Property SolutionData_PLS As String
        Get
            Return AddinReference.Save.ToString
        End Get
        Set(value As String)
            ' Loading here fills AddinReference before any _State entry exists. The next
            ' GetSolution call then seeds the cache from this restored reference instead of
            ' building a fresh input.
            AddinReference.LoadFromXMLPart(value)
        End Set
    End Property

    Public ReadOnly Property AddinReference As InputAndAddinReference
        Get
            If _AddinReference Is Nothing Then
                _AddinReference = New InputAndAddinReference
            End If
            Return _AddinReference
        End Get
    End Property

    ''' <summary>
    ''' One entry per solution GUID, so switching between solutions keeps the edited input of each
    ''' one instead of recreating it.
    ''' </summary>
    Private _State As New Dictionary(Of String, InputAndAddinReference)
    Friend ReadOnly Property GetSolution As SignalInput
        Get
            ' VB string comparison treats an empty string as equal to Nothing, so an empty GUID
            ' also returns Nothing.
            If SolutionGUID_PLS = Nothing Then Return Nothing

            If _State.ContainsKey(SolutionGUID_PLS) = False Then
                ' When the restored AddinReference already refers to the selected GUID, a copy of
                ' it becomes the cache entry, so saved settings are used instead of defaults.
                If AddinReference.IsPopulated AndAlso CType(AddinReference.Addin, AddinClassInfoBase).UniqueGUID = SolutionGUID_PLS Then
                    _State.Add(SolutionGUID_PLS, AddinReference.Copy)
                End If

                If _State.ContainsKey(SolutionGUID_PLS) = False Then
                    ' Otherwise a fresh reference is built: the add-in is looked up by GUID, and
                    ' its default input object is created through DataHelper. FirstOrDefault
                    ' leaves Addin as Nothing when no add-in matches.
                    Dim p As New InputAndAddinReference
                    p.Addin = AllSolutionsAddinClassInfo().FirstOrDefault(Function(__x) CType(__x, AddinClassInfoBase).UniqueGUID = SolutionGUID_PLS)
                    p.Input = DataHelper.GetAddinInputObject(p.Addin)
                    _State.Add(SolutionGUID_PLS, p)
                End If
            End If
            ' Repointing AddinReference here means anything read from it after GetSolution refers
            ' to the active solution. For that reason SubTitle calls GetSolution before reading
            ' AddinReference.Addin.Title.
            _AddinReference = _State(SolutionGUID_PLS)
            Return CType(_State(SolutionGUID_PLS).Input, SignalInput)
        End Get
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Builds the add-in title followed by the solution input's auto title. Any failure,
            ' such as no resolved solution, yields a single space.
            Try
                Dim i = GetSolution
                Return AddinReference.Addin.Title + " " + CType(i, InputBase).GetAutoInputTitle
            Catch ex As Exception
                Return " "
            End Try
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        ' Delegates to the solution input. When GetSolution is Nothing, the call throws instead of
        ' returning a value.
        Return CType(GetSolution, InputIndicatorBase).IsSafeRequest
    End Function

    Private _AllSolutionsAddinClassInfo As List(Of AddinClassInfo)
    Private Function AllSolutionsAddinClassInfo() As List(Of AddinClassInfo)
        ' The add-in list is loaded once, filtered to SignalBase types and sorted by Title. It is
        ' reused by both GetSolution and GetCustomDataFormList.
        If _AllSolutionsAddinClassInfo Is Nothing Then
            _AllSolutionsAddinClassInfo = (From __x In DataHelper.LoadAddins(Me, New List(Of Type)({GetType(SignalBase)})) Order By __x.Title).ToList
        End If
        Return _AllSolutionsAddinClassInfo
    End Function

    Public Overridable Function CanAddproperty(p As Reflection.PropertyInfo) As Boolean
        ' Rejects a property when this class already has one with the same name and type, so a
        ' solution setting cannot shadow one of this class's own settings.
        If Me.GetType.GetProperties.Any(Function(__o) __o.Name = p.Name AndAlso (__o.PropertyType.Equals(p.PropertyType))) Then
            Return False
        ElseIf p.Name = "SolutionData_PLS" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Flattens the solution input's settings into form properties. Each readable, writable and
    ''' included property is wrapped in a PropertyInfoShell whose source is the solution input.
    ''' Properties marked with DataFormGenerateMulitplePropertiesAttribute are expanded by calling
    ''' the solution's own GenerateMultipleProperties, so nested solutions unfold recursively. A
    ''' property that throws is skipped.
    ''' </summary>
    Public Function GenerateMultipleProperties(p As Reflection.PropertyInfo) As List(Of PropertyInfoShell) Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Dim tmp = GetSolution

        Dim p_ As List(Of PropertyInfoShell) = New List(Of PropertyInfoShell)

        Dim tmpType = tmp.GetType
        For Each prop In tmpType.GetProperties
            ' The parameter is reused as the loop variable, so the value passed in does not affect
            ' the result.
            p = prop

            'If property can read and write
            If CanReadWrite(p) = True AndAlso CanIncludeProperty(p) = True Then
                Try
                    If Attribute.IsDefined(p, GetType(DataFormGenerateMulitplePropertiesAttribute), True) Then
                        p_.AddRange((CType(tmp, IDataFormGenerateMultipleProperties).GenerateMultipleProperties(p)).ToList)
                    Else
                        p_.Add(New PropertyInfoShell(p, tmp))
                    End If

                Catch ex As Exception
                End Try
            End If
        Next
        Return p_
    End Function

    Private Function CanIncludeProperty(prop As Reflection.PropertyInfo) As Boolean
        ' Pen and Color settings of the solution are hidden from the form, except a property named
        ' Price_Level_Pen.
        If prop.PropertyType = GetType(System.Windows.Media.Pen) OrElse prop.PropertyType = GetType(System.Windows.Media.Color) Then
            If prop.Name = "Price_Level_Pen" Then
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    Public Function GetAlternateDataBindingSource(p As Reflection.PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        ' A shell property carries its own source object, which is the solution input for
        ' properties produced by GenerateMultipleProperties.
        If TypeOf (p) Is PropertyInfoShell Then
            If CType(p, PropertyInfoShell).SourceObject IsNot Nothing Then
                Return CType(p, PropertyInfoShell).SourceObject
            End If
        End If

        ' A name this class does not define is assumed to belong to the solution input, so binding
        ' goes to GetSolution.
        If GetPropertyInfo(p.Name) Is Nothing Then
            Return GetSolution
        Else
            Return Me
        End If
    End Function

    Public Function GetPropertyInfoForCustomDatabinding(SourceObject As Object, PropertyName As String) As Reflection.PropertyInfo Implements IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        ' Looks the property up on this object when it is the source, and otherwise always on the
        ' current solution input, whatever other object was passed.
        If SourceObject Is Me Then
            Return SuperSubBaseAbstract.GetPropertyInfo(SourceObject, PropertyName)
        Else
            Return SuperSubBaseAbstract.GetPropertyInfo(GetSolution, PropertyName)
        End If
    End Function

    ''' <summary>
    ''' This function is used to populate the custom list
    ''' </summary>
    Public Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements ICreateCustomDataFormList.GetCustomDataFormList
        ' Entries pair each add-in's UniqueGUID with its Title, in the Title order of
        ' AllSolutionsAddinClassInfo. This is the value space of SolutionGUID_PLS.
        Dim p_ As New List(Of KeyValuePair(Of String, String))
        Dim solutions = AllSolutionsAddinClassInfo()
        solutions.ForEach(Sub(s) p_.Add(New KeyValuePair(Of String, String)(CType(s, AddinClassInfoBase).UniqueGUID, s.Title)))
        Return p_
    End Function

    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim p As New DataFormDisplayRule

        ' Only a change of Price_Level_Selection_Style produces rules. The three target settings
        ' are toggled on for the start/end style, and the shift and window size are toggled on for
        ' the window style; every other property name returns an empty rule.
        Select Case PropertyName
            Case "Price_Level_Selection_Style"
                p.AddToogleType("Price_Level_Target_Rules", Me.Price_Level_Selection_Style = EnumSignalSelectionStyle.Use_Start_and_End_Targets)
                p.AddToogleType("Price_Level_Start_Target", Me.Price_Level_Selection_Style = EnumSignalSelectionStyle.Use_Start_and_End_Targets)
                p.AddToogleType("Price_Level_End_Target", Me.Price_Level_Selection_Style = EnumSignalSelectionStyle.Use_Start_and_End_Targets)
                p.AddToogleType("Selection_Shift", Me.Price_Level_Selection_Style = EnumSignalSelectionStyle.Use_Selection_Window)
                p.AddToogleType("Selection_Window_Size", Me.Price_Level_Selection_Style = EnumSignalSelectionStyle.Use_Selection_Window)
        End Select

        Return p
    End Function

    Public Sub SetPropertyValue(PropertyName As String, Value As Object) Implements IDataFormAlternateDataBindingSource.SetPropertyValue
        ' Writes go to the solution input. A solution that itself forwards bindings receives the
        ' call through the interface, so nested solutions are reached. Otherwise the property is
        ' set by name through SuperSubBaseAbstract.
        Dim _solution = GetSolution : If TypeOf (_solution) Is IDataFormAlternateDataBindingSource Then
            CType(_solution, IDataFormAlternateDataBindingSource).SetPropertyValue(PropertyName, Value)
        Else
            CType(_solution, SuperSubBaseAbstract).SetPropertyByName(PropertyName, Value)
        End If
    End Sub

#Region "Body"

    Friend Function GetData() As PriceLevelOutput
        Dim r As New PriceLevelOutput
        With Me
            ' On invalid input, the output carries this input's errors. A generic "Check input" is
            ' added when IsValid reported none.
            If IsValid() = False Then
                r.Errors.Clear()
                r.Errors.Add(.Errors)
                If r.Errors.HasErrors() = False Then
                    r.Errors.Add("Check input")
                End If
                Return r
            End If

            Try
                Dim ___solution = .GetSolution

                ' Transfers this input's state into the solution input before its add-in runs.
                ' Without this, the add-in would run on the solution's own stored settings.
                ___solution.CopyFrom(Me)
                ___solution.ConnectFrom(Me)

                Dim _results As SignalOutput = DataHelper.LoadAddin(Me.AddinReference.Addin).GetData(Me.GetSolution)

                _results = CType(DataHelper.LoadAddin(Me.AddinReference.Addin).GetData(Me.GetSolution), SignalOutput)

                If _results.Errors.Any Then
                    r.Errors.Add(_results.Errors)
                Else
                    Dim n = _results.Data.Count

                    ' The add-in must return at least one signal, and enough to cover the window
                    ' plus the shift. With the defaults of 0 and 0, any non-empty result passes.
                    If n > 0 AndAlso n >= (.Selection_Window_Size + .Selection_Shift) Then
                        r = GetLevel(_results)
                    Else
                        r.Errors.Add("Not enough data points")
                    End If
                End If
            Catch ex As Exception
                r.Errors.Add(ex)
            End Try
            Return r
        End With
    End Function

    Private Function GetLevel(ByVal Signals As SignalOutput) As PriceLevelOutput
        Dim output As New PriceLevelOutput

        Try
            With Me
                Dim prices As New List(Of HistoricalDataPoint)
                Dim historical As New HistoricalDataPointChain

                ' Candles are fetched only for the start/end style, and there must be at least as
                ' many candles as signals. In window style, historical stays an empty chain.
                If .NeedsHistoricalCandles Then
                    historical = .garleDor.Data.OHLC(Me)
                    If historical.Errors.Any OrElse historical.Data.Count < Signals.Data.Count Then
                        output.Errors.Add("Not enough historical data...although we have signals?")
                        Return output
                    End If
                End If

                Dim tmp = Signals.Data.ToList
                ' Filtering comes first, so trimming and the target rules see only the chosen
                ' direction.
                If .Price_Level_Section_Type_Filter <> DataHelper.BullBearBehavior3OptionAny.Either Then
                    tmp = tmp.Where(Function(__x) .IsInFilter(__x.SignalType)).ToList
                End If
                If tmp.Any = False Then
                    output.Errors.Add("No buys and or sells. Filtered!!")
                    Return output
                End If
                ' Example: signals Bull, Bear, Bear with Bearish trimming leave only Bull. If
                ' everything is trimmed away, an error is returned.
                If .Price_Level_Trimming <> EnumSignalTrimming.None Then
                    Dim r As SignalOutputItem.EnumSignalType = EnumSignalTrimming2SignalOutputItemEnumSignalType(.Price_Level_Trimming)
                    If tmp.Last.SignalType = r Then
                        Do While tmp.Any AndAlso tmp.Last.SignalType = r
                            tmp.Remove(tmp.Last)
                        Loop
                    End If
                    If tmp.Any = False Then
                        output.Errors.Add("No buys and or sells. Trimmed!!")
                        Return output
                    End If
                End If
                ' The direction of the last remaining signal is checked against the End or Start
                ' target, depending on the rule. Example: End_Target_Must_Be_Last with end target
                ' Last_Bullish_Signal fails when the last signal is Bearish.
                If .Price_Level_Target_Rules <> EnumTarget_Rules.No_Rules Then
                    Dim r As SignalOutputItem.EnumSignalType = tmp.Last.SignalType
                    Dim s As EnumStartEndTargets = EnumStartEndTargets.First_Candle
                    Select Case .Price_Level_Target_Rules
                        Case EnumTarget_Rules.End_Target_Must_Be_Last : s = .Price_Level_End_Target
                        Case EnumTarget_Rules.Start_Target_Must_Be_Last : s = .Price_Level_Start_Target
                    End Select
                    If IsTargetRulesMet(.Price_Level_Target_Rules, r, s) = False Then
                        output.Errors.Add("Rules don't match for " + .Price_Level_Target_Rules.ToString)
                        Return output
                    End If
                End If

                Select Case .Price_Level_Selection_Style
                    Case EnumSignalSelectionStyle.Use_Selection_Window
                        ' The last index is passed as the anchor for DataHelper.GetSelectionData.
                        ' The selected signals become historical data points, so their own prices
                        ' are averaged.
                        tmp = DataHelper.GetSelectionData(Me, New SignalOutput With {.Data = tmp}, tmp.Count - 1, .Selection_Window_Size > 0)
                        prices = tmp.Select(Function(d) d.ToHistoricalDataPoint).ToList
                    Case EnumSignalSelectionStyle.Use_Start_and_End_Targets
                        ' FindEndDate resolves both targets. A target with no match gives Date
                        ' Nothing, which fails the check below and adds an error. Otherwise,
                        ' candles whose ticks fall between the two target ticks, as decided by
                        ' CommonShared.CompareValues, are kept.
                        Dim _dtEndTarget = FindEndDate(tmp, .Price_Level_End_Target, historical)
                        Dim _dtStartTarget = FindEndDate(tmp, .Price_Level_Start_Target, historical)

                        If _dtEndTarget <> Nothing AndAlso _dtStartTarget <> Nothing Then
                            prices = historical.Data.Where(Function(p) CommonShared.CompareValues(p.Date.Ticks, CommonShared.EnumOperatorTypes.Between, _dtEndTarget.Ticks, _dtStartTarget.Ticks)).ToList
                        Else
                            output.Errors.Add("No buys and or sells.")
                        End If
                End Select

                If prices.Any Then
                    ' Each selected point contributes the price chosen by
                    ' Price_Level_Candle_Price, paired with its date.
                    Dim _values = prices.Select(Function(p) New PriceLevelOutputItem(p.GetPricePointValue(.Price_Level_Candle_Price), p.Date)).ToList

                    If _values Is Nothing OrElse _values.Count = 0 Then
                        output.Errors.Add("No data found matching.")
                        Return output
                    End If

                    ' The chosen average type reduces all values to one. A result of zero or below
                    ' is treated as no match.
                    Dim _finalOpen = DataHelper.CalcAverage(_values.Select(Function(p) Convert.ToDouble(p.Value)).ToList, .Price_Level_Calculation_Type)

                    If _finalOpen <= 0 Then
                        output.Errors.Add("No data found matching.")
                        Return output
                    End If

                    output.Pen = Me.Price_Level_Pen
                    ' The output holds exactly one item: the averaged price, dated with the last
                    ' selected point.
                    output.Data.Add(New PriceLevelOutputItem(_finalOpen, _values.Last.Date))


                Else
                    output.Errors.Add("No prices.")
                    Return output
                End If

            End With
        Catch ex As Exception
            output.Errors.Add(ex)
        End Try
        Return output
    End Function
    ''' <summary>
    ''' End_Target_Must_Be_Last passes when the last signal matches the target's direction, or when
    ''' the target is a candle (mapped to None). Start_Target_Must_Be_Last needs a matching signal
    ''' target, so a candle target always fails. Example: expected First_Bearish_Signal with actual
    ''' Bearish returns True under either rule.
    ''' </summary>
    Private Function IsTargetRulesMet(rule As EnumTarget_Rules,
                                      actual As SignalOutputItem.EnumSignalType,
                                      expected As EnumStartEndTargets) As Boolean
        Select Case rule
            Case EnumTarget_Rules.No_Rules : Return True
            Case EnumTarget_Rules.End_Target_Must_Be_Last
                Return actual = EnumStartEndTargets2SignalOutputItemEnumSignalType(expected) OrElse EnumStartEndTargets2SignalOutputItemEnumSignalType(expected) = SignalOutputItem.EnumSignalType.None
            Case EnumTarget_Rules.Start_Target_Must_Be_Last
                Return actual = EnumStartEndTargets2SignalOutputItemEnumSignalType(expected) AndAlso Not (EnumStartEndTargets2SignalOutputItemEnumSignalType(expected) = SignalOutputItem.EnumSignalType.None)
            Case Else : Return False
        End Select
        Return False
    End Function

    Private Function EnumStartEndTargets2SignalOutputItemEnumSignalType(ByVal e As EnumStartEndTargets) As SignalOutputItem.EnumSignalType
        ' The mapping works by name: Last_Bullish_Signal contains "bull" and maps to Bullish,
        ' while First_Candle contains neither word and maps to None.
        If e.ToString.ToLower.Contains("bull") Then Return SignalOutputItem.EnumSignalType.Bullish
        If e.ToString.ToLower.Contains("bear") Then Return SignalOutputItem.EnumSignalType.Bearish
        Return SignalOutputItem.EnumSignalType.None
    End Function

    Private Function EnumSignalTrimming2SignalOutputItemEnumSignalType(ByVal e As EnumSignalTrimming) As SignalOutputItem.EnumSignalType
        ' Maps trimming choices one to one onto signal types. GetLevel calls this only when
        ' trimming is not None.
        Select Case e
            Case EnumSignalTrimming.Bearish : Return SignalOutputItem.EnumSignalType.Bearish
            Case EnumSignalTrimming.Bullish : Return SignalOutputItem.EnumSignalType.Bullish
            Case EnumSignalTrimming.None : Return SignalOutputItem.EnumSignalType.None
        End Select
    End Function

    ''' <summary>
    ''' Used for both the start and the end target. The null-conditional access yields Nothing when
    ''' a list is empty or no signal matches. In a Date return, Nothing becomes the default date
    ''' that GetLevel tests against. Exceptions also return Nothing.
    ''' </summary>
    Private Function FindEndDate(ByVal signals As List(Of SignalOutputItem), ByVal EndTarget As EnumStartEndTargets, ByVal historical As HistoricalDataPointChain) As Date
        Try
            Select Case EndTarget
                Case EnumStartEndTargets.First_Candle
                    Return historical.Data.FirstOrDefault?.Date
                Case EnumStartEndTargets.Last_Candle
                    Return historical.Data.LastOrDefault?.Date
                Case EnumStartEndTargets.Last_Bearish_Signal
                    Return signals.LastOrDefault(Function(p) p.SignalType = SignalOutputItem.EnumSignalType.Bearish)?.Date
                Case EnumStartEndTargets.Last_Bullish_Signal
                    Return signals.LastOrDefault(Function(p) p.SignalType = SignalOutputItem.EnumSignalType.Bullish)?.Date
                Case EnumStartEndTargets.First_Bullish_Signal
                    Return signals.FirstOrDefault(Function(p) p.SignalType = SignalOutputItem.EnumSignalType.Bullish)?.Date
                Case EnumStartEndTargets.First_Bearish_Signal
                    Return signals.FirstOrDefault(Function(p) p.SignalType = SignalOutputItem.EnumSignalType.Bearish)?.Date
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Helper fucntions
    ''' </summary>
    Private Function IsInFilter(signal As SignalOutputItem.EnumSignalType) As Boolean
        ' Either, or any value other than Bullish or Bearish, keeps every signal.
        Select Case Price_Level_Section_Type_Filter
            Case DataHelper.BullBearBehavior3OptionAny.Bullish : Return signal = SignalOutputItem.EnumSignalType.Bullish
            Case DataHelper.BullBearBehavior3OptionAny.Bearish : Return signal = SignalOutputItem.EnumSignalType.Bearish
        End Select
        Return True
    End Function
    Private Function NeedsHistoricalCandles() As Boolean
        ' Only the start/end style needs candles, because its prices come from the historical
        ' chain rather than from the signals.
        Return Price_Level_Selection_Style <> EnumSignalSelectionStyle.Use_Selection_Window
    End Function

#End Region

End Class
