' Holds the settings for an on-demand Quandl download: dataset code, optional API key, result
' limit, bar interval and the column indices that map downloaded columns to price fields.
' GetQuoteSymbol serializes these settings into a string of the form iqd.qdl.<code>&key=value.
' UpdateInputFromQuoteSymbol reads an &-separated string back, seeding DatatableMapping with
' default columns before applying any column keys. QuandlOnDemandProvider then reads Dataset_Code,
' Limit, the collapse code from GetCollaspeCode and DatatableMapping to build its request.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Attributes
Imports garleDor.EIA
Imports garleDor.Provider
Public NotInheritable Class QuandlOnDemandInput

    Inherits garleDor.Provider.OnDemandDataProviderInput
    Implements garleDor.Interfaces.ICreateCustomDataFormList
    Implements garleDor.Interfaces.IGenerateDataFormDisplayRules
    Implements garleDor.Interfaces.ISupportOnDemandDirectDataQuoteShortID

    ''' <summary>
    ''' Bar1D is also the interval that GetQuoteSymbol omits and the fallback for an unreadable
    ''' collapse value.
    ''' </summary>
    Sub New()
        Me.Base_API_Key = "YOUR_QUANDL_API_KEY"
        Me.Interval = Global.garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1D
        Me.TimeSpan = Global.garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan.Year01
    End Sub

    ''' <summary>
    ''' QuandlOnDemandProvider uses this key whenever API_Key is Nothing or empty.
    ''' </summary>
    <FormSeparator("API Key")>
    Friend Property Base_API_Key As String

    <Display(Description:="Optional. Use this setting if you plan to use premium datasets that require a specific API Key.")>
    Public Property API_Key As String

    <FormSeparator("Data Set")>
    <Display(Description:="Quandl CODE ( Database/Dataset). Get dataset codes from Quandl.com")>
    Public Property Dataset_Code As String


    ''' <summary>
    ''' A value of 0, the default, leaves the column out of the quote symbol, so the mapping from
    ''' SetinitMapping applies.
    ''' </summary>
    <FormSeparator("Mappings")>
    Public Property Open_Column_Index As Integer
    Public Property High_Column_Index As Integer
    Public Property Low_Column_Index As Integer
    Public Property Close_Column_Index As Integer
    Public Property Volume_Column_Index As Integer

    ''' <summary>
    ''' These are hidden from the form. QuandlOnDemandProvider overwrites both on every GetData
    ''' call, and start_date or end_date keys in a quote symbol also set them.
    ''' </summary>
    <FormSeparator("Dates")>
    <HideFormMember>
    Public Property Start_Date As DateTime
    <HideFormMember>
    Public Property End_Date As DateTime

    <FormSeparator("Common")>
    Public Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval
    Public Property TimeSpan As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    ''' <summary>
    ''' A value of 0 is left out of the quote symbol and is replaced by 365 when the provider runs.
    ''' </summary>
    Public Property Limit As Integer
    Public Function ExclusivelySupportsOnDemandDirectDataQuote() As Boolean Implements Interfaces.ISupportOnDemandDirectDataQuoteShortID.ExclusivelySupportsOnDemandDirectDataQuote
        Return False
    End Function
    Public Function GetOnDemandDirectDataQuoteShortID() As String Implements Interfaces.ISupportOnDemandDirectDataQuoteShortID.GetOnDemandDirectDataQuoteShortID
        Return "qdl"
    End Function
    Public Function GetQuoteSymbol() As String Implements Interfaces.ISupportOnDemandDirectDataQuoteShortID.GetQuoteSymbol

        Dim Quote As New Text.StringBuilder
        ' In VB, = Nothing is also true for an empty string, so a blank code yields the error text
        ' instead of a symbol.
        If Me.Dataset_Code = Nothing Then
            Quote.Append("Error : set dataset code")
        Else
            ' For example, code DB/SET with Limit 100, Interval Bar1W and Close_Column_Index 4
            ' gives iqd.qdl.DB/SET&limit=100&collapse=Bar1W&cc=4.
            Quote.Append("iqd" & ".")
            Quote.Append(GetOnDemandDirectDataQuoteShortID() & ".")
            Quote.Append(Me.Dataset_Code)

            If Me.Limit > 0 Then
                Quote.Append(ArgumentAsString("limit", Limit))
            End If

            ' The enum name is written rather than the Quandl collapse code, so
            ' UpdateInputFromQuoteSymbol can read it back with Enum.Parse.
            If Me.Interval <> Global.garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1D Then
                Quote.Append(ArgumentAsString("collapse", Me.Interval.ToString))
            End If

            If Me.Open_Column_Index > 0 Then
                Quote.Append(ArgumentAsString("co", Open_Column_Index))
            End If

            If Me.Close_Column_Index > 0 Then
                Quote.Append(ArgumentAsString("cc", Close_Column_Index))
            End If

            If Me.High_Column_Index > 0 Then
                Quote.Append(ArgumentAsString("ch", High_Column_Index))
            End If

            If Me.Low_Column_Index > 0 Then
                Quote.Append(ArgumentAsString("cl", Low_Column_Index))
            End If

            If Me.Volume_Column_Index > 0 Then
                Quote.Append(ArgumentAsString("cv", Volume_Column_Index))
            End If

        End If

        Return Quote.ToString
    End Function

    ''' <summary>
    ''' Parses a string of the form code&amp;key=value&amp;..., storing the first element unchanged
    ''' as Dataset_Code; nothing here removes an iqd.qdl. prefix. Any exception, including one from
    ''' a Nothing QuoteSymbol, is swallowed, and the fields set up to that point are kept.
    ''' </summary>
    Public Sub UpdateInputFromQuoteSymbol(QuoteSymbol As String) Implements Interfaces.ISupportOnDemandDirectDataQuoteShortID.UpdateInputFromQuoteSymbol

        Try

            ' Default columns are seeded first, so the column keys parsed below override them
            ' instead of becoming the only entries.
            SetinitMapping()
            Dim param() = QuoteSymbol.Split("&"c)
            'reads dataset first 
            Me.Dataset_Code = param(0)
            Dim ParameterKeyItem As String
            Dim ParameterValueItem As String
            If param.Length > 1 Then
                For i = 1 To param.Length - 1
                    ' Each pair has its own Try. A pair without = (index out of range), or a value
                    ' that fails conversion such as limit=abc, skips only that pair.
                    Try
                        ' Keys are lowered to match case-insensitively, while values keep their
                        ' case. Unknown keys fall through the Select Case and are ignored.
                        ParameterKeyItem = param(i).Split("=")(0).ToLower
                        ParameterValueItem = param(i).Split("=")(1)
                        Select Case ParameterKeyItem
                            Case "cc"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.[Close], ParameterValueItem)
                            ' cd sets the Date column, a key that GetQuoteSymbol never writes.
                            Case "cd"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Date, ParameterValueItem)
                            Case "ch"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.High, ParameterValueItem)
                            Case "cl"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Low, ParameterValueItem)
                            Case "co"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Open, ParameterValueItem)
                            Case "cv"
                                SetDatatableMappingIndex(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Volume, ParameterValueItem)
                            Case "limit"
                                Me.Limit = ParameterValueItem
                            Case "collapse"
                                Try
                                    ' Accepts the enum names that GetQuoteSymbol writes, such as
                                    ' Bar1W, and numeric strings through Enum.Parse. Anything else
                                    ' falls back to Bar1D.
                                    Me.Interval = [Enum].Parse(Global.garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1D.GetType, ParameterValueItem)
                                Catch ex As Exception
                                    'added to aviod loading corrupted
                                    Me.Interval = Global.garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1D
                                End Try
                            Case "start_date"
                                Me.Start_Date = ParameterValueItem
                            Case "end_date"
                                Me.End_Date = ParameterValueItem
                        End Select
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the mapping only when it is empty: Date comes from column 0, and Close, Open, High and
    ''' Low all come from column 1, so all four prices read the same column. Volume gets no default,
    ''' and an existing mapping, including earlier overrides, is left as it is.
    ''' </summary>
    Friend Sub SetinitMapping()

        If Me.DatatableMapping.Count = 0 Then
            Me.DatatableMapping.Add(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Date, 0)
            Me.DatatableMapping.Add(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Close, 1)
            Me.DatatableMapping.Add(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Open, 1)
            Me.DatatableMapping.Add(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.High, 1)
            Me.DatatableMapping.Add(Global.garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields.Low, 1)
        End If
    End Sub
    ''' <summary>
    ''' Returns a new default rule for every PropertyName, because the Select Case branch has no
    ''' body.
    ''' </summary>
    Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim rule As New garleDor.Rules.DataFormDisplayRule()
        Dim ShowOnlyTheseMembers As List(Of String) = New List(Of String)()
        Dim HideOnlyTheseMembers As List(Of String) = New List(Of String)()

        Select Case PropertyName
            Case "Criteria_Group"
        End Select

        Return rule
    End Function

    ''' <summary>
    ''' Returns an empty list for every PropertyName.
    ''' </summary>
    Function GetCustomDataFormList(PropertyName As String) As List(Of KeyValuePair(Of String, String)) Implements Interfaces.ICreateCustomDataFormList.GetCustomDataFormList
        Dim TheList As New List(Of KeyValuePair(Of String, String))
        Select Case PropertyName
            Case "NoneListed"
        End Select
        Return TheList
    End Function

    Function GetCollaspeCode() As Quandl.EnumQuandlcollapseCodes
        Return GetCollaspeCode(Me.Interval)
    End Function

    ''' <summary>
    ''' Bar1M, Bar1W and Bar1Y map to monthly, weekly and annual. Every other interval, Bar1D
    ''' included, becomes daily, so none and quarterly are never returned. For example, Bar1W gives
    ''' weekly, which the provider sends as collapse=weekly.
    ''' </summary>
    Function GetCollaspeCode(t As Data.HistQuoteDataBaseRequest.EnumBarInterval) As Quandl.EnumQuandlcollapseCodes
        Select Case t
            Case Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1M
                Return Quandl.EnumQuandlcollapseCodes.monthly
            Case Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1W
                Return Quandl.EnumQuandlcollapseCodes.weekly
            Case Data.HistQuoteDataBaseRequest.EnumBarInterval.Bar1Y
                Return Quandl.EnumQuandlcollapseCodes.annual
            Case Else
                Return Quandl.EnumQuandlcollapseCodes.daily
        End Select
    End Function

    ''' <summary>
    ''' Overwrites an existing entry or adds a new one, so a key that is already present does not
    ''' make Add throw here.
    ''' </summary>
    Private Sub SetDatatableMappingIndex(DatatableHeaderKey As garleDor.Data.HistoricalDataPoint.EnumHistoricalDatapointFields, Value As String)
        If Me.DatatableMapping.ContainsKey(DatatableHeaderKey) Then
            Me.DatatableMapping.Item(DatatableHeaderKey) = Value
        Else
            Me.DatatableMapping.Add(DatatableHeaderKey, Value)
        End If
    End Sub

    ''' <summary>
    ''' Produces &amp;key=value from the value's string form; for example, ("cc", 4) gives
    ''' &amp;cc=4.
    ''' </summary>
    Private Function ArgumentAsString(ParameterKey As String, ParameterValue As String) As String
        Return String.Format("&{0}={1}", ParameterKey, ParameterValue)
    End Function
End Class
