' Builds editable values for a method's reflected parameters, shows them in DataForm1 and keeps
' them in XML layout. LoadLayout fills savedParameters with raw strings by parameter name.
' UpdateFormView then builds parameterValues from those strings or from each parameter's default,
' and binds it to the form. Edits come back through DataForm1_OnIsDirty, which converts them and
' records them in both dictionaries, and SaveLayout writes parameterValues out. LoadLayout has to
' run before UpdateFormView if saved strings are to become the initial values.
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports garleDor.Interfaces
Imports garleDor.Abstracts.SuperSubBaseAbstract
Imports System.Xml.Linq
Partial Public NotInheritable Class ScriptFormView
    Implements ILayout, IDisposable

#Region "Dispose"

    ''' <summary>
    ''' Only sets the flag; neither branch releases anything.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' The dictionary bound to DataForm1. Every lookup in this class matches keys by parameter
    ''' Name, not by ParameterInfo identity.
    ''' </summary>
    Private parameterValues As Dictionary(Of ParameterInfo, Object) = New Dictionary(Of ParameterInfo, Object)()

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Raw string values by parameter name, filled by LoadLayout and by form edits, and read when
    ''' UpdateFormView builds parameterValues.
    ''' </summary>
    Private savedParameters As Dictionary(Of String, String) = New Dictionary(Of String, String)()

#Region "ILayout"

    ''' <summary>
    ''' Comma-joined parameter type names from GetParameterSignature, for example "Int32,String,"
    ''' for (Int32, String).
    ''' </summary>
    Public Property ParameterSignature As String
    Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        ' Cleared first, so a layout with no ScriptFormView element leaves no strings from an
        ' earlier load.
        Me.savedParameters.Clear()
        Dim xeLoad = GetLoadByKey(e, "ScriptFormView")

        If xeLoad Is Nothing Then Return

        Me.ParameterSignature = LoadAttributeShared(xeLoad, NameOf(Me.ParameterSignature), Me.ParameterSignature)

        Dim xe = GetLoadByKey(xeLoad, "Parameters")
        If xe Is Nothing Then Return

        ' Each attribute holds one parameter name and its stored string; a repeated name
        ' overwrites through SetSavedParameter.
        For Each a As XAttribute In xe.Attributes()
            Me.SetSavedParameter(a.Name.LocalName, a.Value)
        Next
    End Sub

    ''' <summary>
    ''' Adds the key or replaces its value, so callers never hit a duplicate-key error.
    ''' </summary>
    Private Sub SetSavedParameter(Key As String, Value As String)
        If Me.savedParameters.ContainsKey(Key) Then
            Me.savedParameters(Key) = Value
        Else
            Me.savedParameters.Add(Key, Value)
        End If
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        Dim xeLayout = CreateNewXElement(Me)
        SaveAttributeShared(xeLayout, NameOf(Me.ParameterSignature), Me.ParameterSignature)

        ' The Parameters child is written only when values exist.
        If Me.parameterValues.Count > 0 Then
            Dim xeParam = CreateNewByName("Parameters")
            Me.parameterValues.ToList.ForEach(Sub(i)
                                                  ' Types that CanAdd rejects are skipped here, as
                                                  ' they are when the dictionary is built.
                                                  If Not CanAdd(i.Key.ParameterType) Then Return

                                                  Try
                                                      ' Color is written through ToString so that
                                                      ' GetPropertyValue can read it back with
                                                      ' ColorConverter. A value the save call rejects is
                                                      ' dropped without stopping the loop.
                                                      SaveAttributeShared(xeParam, i.Key.Name, If(TypeOf i.Value Is Color, i.Value.ToString(), i.Value))
                                                  Catch
                                                  End Try

                                              End Sub)

            SaveToByKey(xeLayout, "Parameters", xeParam)
        End If

        SaveToByKey(e, "ScriptFormView", xeLayout)
    End Sub

#End Region

    ''' <summary>
    ''' If no key has that name, FirstOrDefault yields a pair with a Nothing key, and DefaultValue
    ''' is returned.
    ''' </summary>
    Friend Function GetParameterValue(p As ParameterInfo, DefaultValue As Object) As Object
        Dim storedValue As Object

        Try
            Dim kv = (From r In Me.parameterValues Where r.Key.Name = p.Name).FirstOrDefault()
            If kv.Key Is Nothing Then GoTo ReturnDefault
            storedValue = kv.Value

        Catch ex As Exception
            GoTo ReturnDefault
        End Try

        Return storedValue

ReturnDefault:

        Return DefaultValue

    End Function

    ''' <summary>
    ''' Passes value types (enums, DateTime, Color), String and Pen, and rejects other reference
    ''' types; Int32 gives True, a List gives False.
    ''' </summary>
    Public Shared Function CanAdd(m As Type) As Boolean

        If Not m.IsClass OrElse (m Is GetType(String) OrElse m Is GetType(Color)) OrElse
        m Is GetType(Pen) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Starts as Nothing, which &amp;= treats as empty, so an empty array returns Nothing and every
    ''' other result ends with a comma.
    ''' </summary>
    Private Function GetParameterSignature(ps As ParameterInfo()) As String
        Dim s = CStr(Nothing)
        For Each p In ps
            s &= p.ParameterType.Name & ","
        Next

        Return s

    End Function

    Public Sub UpdateFormView(p As System.Reflection.ParameterInfo())

        ' Nothing resets everything, saved strings included.
        If p Is Nothing Then
            Me.DataForm1.DataFormItem = Nothing
            Me.parameterValues.Clear()
            Me.savedParameters.Clear()
            Me.ParameterSignature = Nothing

            Return
        End If

        Dim s1 = GetParameterSignature(p)

        ' The same signature with a bound form and values present keeps the current values and any
        ' edits. Otherwise the dictionary is rebuilt.
        If Me.ParameterSignature = s1 AndAlso Me.DataForm1.DataFormItem IsNot Nothing Then
            If Me.parameterValues.Count > 0 Then
                Return
            End If


        End If

        ' Unbinds before rebuilding; the form is bound again only to the finished dictionary.
        Me.DataForm1.DataFormItem = Nothing

        Me.parameterValues.Clear()
        Dim a As ParameterInfo

        For Each a In p

            ' When names repeat, the first parameter wins.
            If (From r In Me.parameterValues Where r.Key.Name = a.Name).Any Then Continue For

            Try

                If Not CanAdd(a.ParameterType) Then Continue For
                ' A saved string is converted to the parameter type; otherwise the parameter's
                ' DefaultValue is used. A failed conversion or Add skips only that parameter.
                Me.parameterValues.Add(a, If(Me.savedParameters.ContainsKey(a.Name), GetPropertyValue(Me.savedParameters(a.Name), a.ParameterType), a.DefaultValue))

            Catch ex As Exception

            End Try

        Next

        Me.DataForm1.DataFormItem = Me.parameterValues

        Me.ParameterSignature = s1
    End Sub

    ''' <summary>
    ''' v is a string from the layout or a value from the form; the result is the form that
    ''' parameterValues stores.
    ''' </summary>
    Friend Function GetPropertyValue(v As Object, t As Type) As Object

        If t.IsEnum Then
            ' An enum is parsed by name, and an empty or unparsable value gives Nothing.
            If v = Nothing Then
                Return Nothing
            End If

            Try
                Return [Enum].Parse(t, CStr(v))
            Catch ex As Exception
                Return Nothing
            End Try

        End If


        ' Chooses by the type's Name alone.
        Select Case t.Name

            Case NameOf(Color)
                v = If(TypeOf v Is Color, v, ColorConverter.ConvertFromString(CStr(v)))
            Case NameOf(DateTime)
                If Not String.IsNullOrEmpty(v) Then

                    ' EDT and EST are removed so the remaining text can be parsed.
                    If v.ToString.Contains("EDT") Then
                        v = v.ToString.Replace("EDT", "")
                    End If

                    If v.ToString.Contains("EST") Then
                        v = v.ToString.Replace("EST", "")
                    End If

                    Dim sv = CStr(v)
                    Dim lValue As Long = 0
                    ' A whole-number string counts as milliseconds after 1970-01-01, and
                    ' ToLocalTime treats that base as UTC; "86400000" becomes 1970-01-02 00:00 UTC
                    ' in local time.
                    If Long.TryParse(sv, lValue) Then
                        Dim olddate As New DateTime(1970, 1, 1, 0, 0, 0)
                        olddate = olddate.AddMilliseconds(CDbl(v))
                        v = olddate.ToLocalTime()
                    Else
                        ' Other text goes through CDate, whose failure is thrown to the caller.
                        v = CDate(v)
                    End If
                Else
                    v = Nothing
                End If
            Case Else

                Try
                    ' If conversion fails, v is returned unchanged.
                    v = Convert.ChangeType(v, t)
                Catch ex As Exception

                End Try


        End Select

        Return v

    End Function

    ''' <summary>
    ''' key is a parameter name. An unknown name gives a Nothing key, the indexer then throws, and
    ''' the edit is ignored.
    ''' </summary>
    Private Sub DataForm1_OnIsDirty(o As Object, key As String, v As Object) Handles DataForm1.OnIsDirty
        Try
            Dim changedParameter = (From r In Me.parameterValues Where r.Key.Name = key).FirstOrDefault().Key
            Me.parameterValues(changedParameter) = GetPropertyValue(v, changedParameter.ParameterType)
            ' Mirrors the converted value as a string, so a later rebuild in UpdateFormView starts
            ' from the edit.
            Me.SetSavedParameter(changedParameter.Name, If(TypeOf Me.parameterValues(changedParameter) Is Color, Me.parameterValues(changedParameter).ToString(), CStr(Me.parameterValues(changedParameter))))

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A missing attribute throws inside the Try and gives "".
    ''' </summary>
    Private Function GetAttributeText(xe As XElement, attName As String) As String
        If xe Is Nothing Then Return ""
        Try
            Return xe.Attribute(attName).Value
        Catch
            Return ""
        End Try
    End Function

    Public Sub UpdateFormParameters(e As XElement)

        ' Queued on the UI thread with BeginInvoke, so callers on other threads can use it; it
        ' returns before the labels change.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          If e Is Nothing Then
                                              Me.LabelTitle.Text = ""
                                              Me.Description.Text = ""

                                              Me.Description.Visibility = Visibility.Collapsed
                                              Me.LabelTitle.Visibility = Visibility.Collapsed
                                              Return
                                          End If


                                          ' Each label takes the Text attribute of its child
                                          ' element and is hidden when that text is empty.
                                          Me.LabelTitle.Text = If(e.Element("Title") Is Nothing, "", GetAttributeText(e.Element("Title"), "Text"))
                                          Me.Description.Text = If(e.Element("Description") Is Nothing, "", GetAttributeText(e.Element("Description"), "Text"))

                                          Me.LabelTitle.Visibility = If(Me.LabelTitle.Text = "", Windows.Visibility.Collapsed, Windows.Visibility.Visible)
                                          Me.Description.Visibility = If(Me.Description.Text = "", Windows.Visibility.Collapsed, Windows.Visibility.Visible)
                                      Catch ex As Exception

                                      End Try
                                  End Sub)


    End Sub

End Class
