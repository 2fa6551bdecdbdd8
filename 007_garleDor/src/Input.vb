' Turns user-written VB.Net or C# scripts into a true/false buy or sell condition for the strategy
' engine. Each GetData builds a ScriptMC from the editor state XML, gives it the user's code and
' the strategy ID, and may swap that code for a watched file's contents through
' ProcessForFileWatching. It then runs the script through ScriptingHelper and turns a Boolean
' return into one StrategyUtilityItemStatus, recording anything else as errors. The last file time
' seen is kept in the input's Session under "LastScriptDate", and later calls compare the file
' against it. The swing point base class returns itself as the data form's binding source and
' builds form fields from its own properties.
Imports garleDor.Data.HistQuoteDataBaseRequest
Imports System.Reflection

<Serializable()>
Public Class Advanced_Script_Addin
    Inherits garleDor.Addin.StrategyUtilityBase
    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {.Title = "[i] garleDor VB.Net, C# Scripting with Advanced dynamic parameter support.",
                                                          .Description = "Grants the ability to create trading solutions using script and also expose variables that can be consumed by the target script.",
                                                          .UniqueGUID = "AFD7188C-DC28-4AD3-BA5C-E059D033DD3A",
                                                          .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Advanced_Junior,
                                                          .SortPriority = 2,
                                                          .Released = New Date(2017, 9, 18)}
        End Get
    End Property

    ''' <summary>
    ''' Compares the time stored in the session with the watcher's file time. On a difference, or
    ''' when the watcher holds no code, it loads the file if it exists, copies the code into s and
    ''' sets CodeChanged. Otherwise any cached code is still copied in. Exceptions are swallowed, so
    ''' s keeps whatever was assigned before the failing step and the caller carries on.
    ''' </summary>
    Friend Shared Sub ProcessForFileWatching(s As Scripting.ScriptMC, e As garleDor.Addin.InputBase)
        Try

            ' Reset first so that a caller sees True only when this call took fresh code from the
            ' file.
            s.CodeChanged = False
            Dim res As IOUtil.ScriptFileWatcherReferenence = e.garleDor.SystemInfo.GetWatchFileStart(s.ItemGUID, New IO.FileInfo(s.WatchScriptFile))
            ' When the watcher reports errors, nothing is copied and the session time is left as
            ' it was.
            If res IsNot Nothing AndAlso Not res.Errors.Any() Then

                ' The session holds ticks as a Long and is read with Date.MinValue ticks as the
                ' fallback, so a script with no stored time normally compares as changed.
                s.LastChanged = New DateTime(CLng(e.Session("LastScriptDate", Date.MinValue.Ticks)))
                If s.LastChanged <> res.LastChanged OrElse String.IsNullOrEmpty(res.Code) Then
                    If IO.File.Exists(res.File.FullName) Then
                        ' The file is read only when the watcher has no cached code; a changed
                        ' time with cached code reuses res.Code as it is.
                        If String.IsNullOrEmpty(res.Code) Then res.LoadScript()
                        If Not String.IsNullOrEmpty(res.Code) Then
                            Try
                                ' A failure to play the sound is ignored so that it cannot block
                                ' the code update below.
                                System.Media.SystemSounds.Beep.Play()
                            Catch ex As Exception

                            End Try
                            s.Code = res.Code
                            s.CodeChanged = True
                        End If
                    End If
                ElseIf Not String.IsNullOrEmpty(res.Code) Then
                    ' The time is unchanged, but the watcher's code still replaces the saved
                    ' script, without setting CodeChanged.
                    s.Code = res.Code
                End If
                s.LastChanged = res.LastChanged

                ' Stored even when nothing was loaded. If the session holds T1 and the watcher
                ' reports T2, the file is loaded and T2 is stored; the next call then sees T2
                ' equal to T2 and sets no change.
                e.Session("LastScriptDate") = s.LastChanged.Ticks

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Gives one status item when the script returns a Boolean; otherwise the output carries
    ''' errors. Invalid input copies e's errors and adds "Check input" when there were none, so a
    ''' failed check never looks like an empty success.
    ''' </summary>
    Public Function GetData(ByVal e As Script_AddinInput) As garleDor.Addin.StrategyUtilityOutput
        'Get the trading solution as defined by the user's data
        'determines the condition for buy or sell
        Dim res As New garleDor.Addin.StrategyUtilityOutput
        If e.IsValid Then
            Try
                Dim s = New Scripting.ScriptMC

                Dim xml As System.Xml.Linq.XDocument
                ' A null or malformed ScriptingControlState throws here and is caught below as an
                ' output error.
                xml = System.Xml.Linq.XDocument.Load(New System.IO.StringReader(e.ScriptingControlState))
                s.Runtime_Mode = e.Runtime_Mode
                s.IncludeDebugInformation = s.IsDebugMode
                s.Load(xml.Descendants("garleDor.Scripting.Script").FirstOrDefault)

                ' Set before file watching, so the watched file's code replaces it when the
                ' watcher supplies any.
                s.Code = e.Script 'set the user code solution in the scripting object

                s.ItemGUID = e.StrategyID

                If s.WatchesFileWhileExecuting Then
                    ' Writing s.Code back keeps e.Script equal to the code that is actually run.
                    ProcessForFileWatching(s, e)
                    e.Script = s.Code
                End If

                Dim input = e.GetPopulatedScriptInputObject
                If TypeOf input Is garleDor.Addin.ScriptInputBase Then

                    ' Only inputs deriving from ScriptInputBase receive the runtime mode; any
                    ' other input object passes through unchanged.
                    DirectCast(input, garleDor.Addin.ScriptInputBase).Runtime_Mode = e.Runtime_Mode
                End If

                Dim om As Scripting.ScriptBase = Global.garleDor.Scripting.ScriptingHelper.GetConditionResult(s, e, input) 'execute the target solution
                If om.Errors.Any Then
                    res.Errors.Add(om.Errors)
                Else
                    ' Any non-Boolean return, Nothing included, is reported as an error rather
                    ' than converted.
                    If TypeOf om.ReturnValue Is Boolean Then
                        res.Add(New garleDor.Addin.StrategyUtilityItemStatus(CBool(om.ReturnValue)))
                    Else
                        res.Errors.Add("The scripting solution must only return true or false")
                    End If

                End If
            Catch ex As Exception
                ' Exceptions from parsing, loading or running the script become output errors
                ' instead of propagating.
                res.Errors.Add(ex)
            End Try
        Else
            res.Errors.Add(e.Errors)
            If Not res.Errors.HasErrors Then res.Errors.Add("Check input")
        End If
        Return res
    End Function

End Class

''' <summary>
''' Symbol, Interval and Time_Span are hidden from the form, so the input shown to users is just the
''' script and its editor.
''' </summary>
<Serializable()>
Public NotInheritable Class Basic_Script_AddinInput
    Inherits garleDor.Addin.StrategyUtilityInput
    Implements garleDor.Interfaces.IIgnorePropertyExtensionInput

    Public Overrides Function GetIconName(ByVal info As Addin.AddinClassInfo) As String
        Return "Basic_Script_Addin.png"
    End Function

    Private _Interval As EnumBarInterval
    <Attributes.HideFormMember>
    Public Overrides Property Interval() As EnumBarInterval
        Get
            Return _Interval
        End Get
        Set(ByVal value As EnumBarInterval)
            _Interval = value
        End Set
    End Property

    Private _Symbol As String
    <Attributes.HideFormMember>
    Public Overrides Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(ByVal value As String)
            _Symbol = value
        End Set
    End Property

    Private _Time_Span As EnumBarTimeSpan
    <Attributes.HideFormMember>
    Public Overrides Property Time_Span() As EnumBarTimeSpan
        Get
            Return _Time_Span
        End Get
        Set(ByVal value As EnumBarTimeSpan)
            _Time_Span = value
        End Set
    End Property


    Private _Script As String
    <ComponentModel.DataAnnotations.Display(Order:=1000)>
    <Attributes.FormCustomControlAttribute(Attributes.FormCustomControlAttribute.EnumCustomControl.VisualBasic, "ScriptingControlState")>
    <Attributes.HideSettingFromAddinAutoTitleDisplay()>
    Public Property Script As String
        Get
            Return _Script
        End Get
        Set(ByVal value As String)
            ' NotifyChange fires only on a real change, so assigning the same text again raises
            ' nothing.
            If _Script <> value Then
                _Script = value
                NotifyChange("Script")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the editor's state as XML, which GetData parses; it is hidden from the form and from
    ''' the auto title.
    ''' </summary>
    Private _ScriptingControlState As String
    <Attributes.HideSettingFromAddinAutoTitleDisplay>
    <Attributes.HideFormMember>
    Public Property ScriptingControlState As String
        Get
            Return _ScriptingControlState
        End Get
        Set(ByVal value As String)
            _ScriptingControlState = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Always a single space.
            Return String.Format(" ")
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function
End Class

<Serializable()>
Public NotInheritable Class Basic_Script_Addin
    Inherits garleDor.Addin.StrategyUtilityBase

    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {.Title = "[i] garleDor VB.Net, C# Scripting",
                                                          .Description = "Grants the ability to create trading solutions using script.",
                                                          .UniqueGUID = "25027BA9-8B52-4B81-A7E6-5AF37A20C500",
                                                          .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Advanced_Junior,
                                                          .Released = New Date(2017, 9, 18)}
        End Get
    End Property

    ''' <summary>
    ''' Unlike the advanced version, this sets no runtime mode or debug flag. It always consults the
    ''' file watcher, leaves e.Script unchanged, and runs the script through
    ''' GetConditionResultToAddInConnectionMCS without a separate input object.
    ''' </summary>
    Public Function GetData(ByVal e As Basic_Script_AddinInput) As garleDor.Addin.StrategyUtilityOutput
        'Get the trading solution as defined by the user's data
        'determines the condition for buy or sell
        Dim res As New garleDor.Addin.StrategyUtilityOutput
        If e.IsValid Then
            Try
                Dim s = New Scripting.ScriptMC

                Dim xml As System.Xml.Linq.XDocument
                xml = System.Xml.Linq.XDocument.Load(New System.IO.StringReader(e.ScriptingControlState))

                s.Load(xml.Descendants("garleDor.Scripting.Script").FirstOrDefault)

                s.Code = e.Script 'set the user code solution in the scripting object

                s.ItemGUID = e.StrategyID

                ' Called whatever WatchesFileWhileExecuting says, so a watched file can replace
                ' e.Script's code here too.
                Advanced_Script_Addin.ProcessForFileWatching(s, e)

                Dim om = Global.garleDor.Scripting.ScriptingHelper.GetConditionResultToAddInConnectionMCS(s, e) 'execute the target solution
                If om.Errors.Any Then
                    res.Errors.Add(om.Errors)
                Else
                    If TypeOf om.ReturnValue Is Boolean Then
                        res.Add(New garleDor.Addin.StrategyUtilityItemStatus(CBool(om.ReturnValue)))
                    Else
                        res.Errors.Add("The scripting solution must only return true or false")
                    End If

                End If
            Catch ex As Exception
                res.Errors.Add(ex)
            End Try
        Else
            res.Errors.Add(e.Errors)
            ' Same fallback as the advanced version: an invalid input with no errors of its own
            ' still yields "Check input".
            If Not res.Errors.HasErrors Then res.Errors.Add("Check input")
        End If
        Return res
    End Function

End Class

<Serializable()>
Public MustInherit Class Swing_Point_Solutions_Input_BaseClass
    Inherits LocalSignalInputBase
    Implements garleDor.Interfaces.IDataFormAlternateDataBindingSource
    Implements garleDor.Interfaces.IDataFormGenerateMultipleProperties
    Implements garleDor.Interfaces.IGenerateDataFormDisplayRules


    Public MustOverride Function GetData(ByVal e As Swing_Point_Solutions_Input) As garleDor.Addin.SignalOutput

    Public Overridable Function GetSolutionTitle() As String
        ' The runtime type name with underscores turned into spaces, so a subclass named A_B is
        ' titled "A B".
        Return Me.GetType.Name.Replace("_", " ")
    End Function


    Private _Include As Addin.SignalOutputItem.BuySellInclusionFilter
    <Attributes.HideFormMember()>
    Public Overrides Property Include As Addin.SignalOutputItem.BuySellInclusionFilter
        Get
            Return _Include
        End Get
        Set(ByVal value As Addin.SignalOutputItem.BuySellInclusionFilter)
            _Include = value
        End Set
    End Property

    Public Overridable Function CanAddproperty(PropertyName As String) As Boolean
        Select Case PropertyName
            ' Flag_Color is the only property kept off the generated form; subclasses may override
            ' this to exclude more.
            Case "Flag_Color"
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' The parameter p is not used. The properties come from the runtime type, so a subclass's
    ''' read-write properties are included too unless CanAddproperty rejects them.
    ''' </summary>
    Public Overridable Function GenerateMultipleProperties(ByVal p As System.Reflection.PropertyInfo) As System.Collections.Generic.List(Of Data.PropertyInfoShell) Implements Interfaces.IDataFormGenerateMultipleProperties.GenerateMultipleProperties
        Dim res As New List(Of Data.PropertyInfoShell)

        Dim props = Me.GetType.GetProperties()
        For Each pi In props
            If Abstracts.SuperSubBaseAbstract.CanReadWrite(pi) AndAlso CanAddproperty(pi.Name) Then
                res.Add(New Data.PropertyInfoShell(pi, Me))
            End If
        Next

        Return res
    End Function

    Public Overridable Function GetAlternateDataBindingSource(ByVal p As System.Reflection.PropertyInfo) As Object Implements Interfaces.IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        ' Binds every property to this instance.
        Return Me
    End Function

    Public Overridable Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        ' Each property gets a new default rule, whatever its name.
        Return New garleDor.Rules.DataFormDisplayRule
    End Function

    Public Overridable Function GetPropertyInfoForCustomDatabinding(ByVal SourceObject As Object, ByVal PropertyName As String) As System.Reflection.PropertyInfo Implements Interfaces.IDataFormAlternateDataBindingSource.GetPropertyInfoForCustomDatabinding
        ' On an exception the function falls through and returns Nothing.
        Try
            Return Abstracts.SuperSubBaseAbstract.GetPropertyInfo(SourceObject, PropertyName)
        Catch ex As Exception

        End Try
    End Function

    Public Overridable Sub SetPropertyValue(ByVal PropertyName As String, ByVal Value As Object) Implements Interfaces.IDataFormAlternateDataBindingSource.SetPropertyValue
        ' Errors from setting the value are swallowed, so the data form never sees them.
        Try
            SetPropertyByName(PropertyName, Value)
        Catch ex As Exception

        End Try
    End Sub

End Class
