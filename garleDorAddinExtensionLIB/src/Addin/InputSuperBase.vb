Namespace Addin

    ''' <summary>
    ''' The root of every add-in input. An input is a plain object whose public properties the host
    ''' shows on its data form and saves as XML (SuperBaseAbstract); before the host calls the add-in
    ''' it hands the input the connection to the program (garleDor), the order the run belongs to
    ''' (AssociatedOrderInfo), the strategy (StrategyID) and the data route and time (DataSourceContext).
    ''' </summary>
    <Serializable()> Public Class InputSuperBase : Inherits Abstracts.BaseAbstract

        <NonSerialized()> Private _Connection As AddInConnection
        Private _LocalSession As Collections.Session

        ''' <summary>The program's services; set by the host before each run.</summary>
        <Attributes.HideFormMember(), Xml.Serialization.XmlIgnore()>
        Public Property garleDor As AddInConnection
            Get
                Return _Connection
            End Get
            Set(value As AddInConnection)
                _Connection = value
                If value IsNot Nothing Then AddInConnection.Current = value
            End Set
        End Property

        ''' <summary>The Display attribute (title, description) of o's property PropertyName, or Nothing.</summary>
        Public Shared Function GetPropertyDisplayAttribute(o As Object, PropertyName As String) As ComponentModel.DataAnnotations.DisplayAttribute
            Dim p = Abstracts.SuperSubBaseAbstract.GetPropertyInfo(o, PropertyName)
            If p Is Nothing Then Return Nothing
            Return CType(Attribute.GetCustomAttribute(p, GetType(ComponentModel.DataAnnotations.DisplayAttribute)), ComponentModel.DataAnnotations.DisplayAttribute)
        End Function

        <Attributes.HideFormMember()> Public Property DataSourceContext As New Data.DataSourceContext
        <Attributes.HideFormMember()> Public Property AssociatedOrderInfo As Abstracts.OrderProxy
        <Attributes.HideFormMember()> Public Property StrategyID As String
        <Attributes.HideFormMember()> Public Property RequestHint As InputBase.EnumRequestHint
        <Attributes.HideFormMember()> Public Property PropertyExtensionContext As InputBase.EnumPropertyExtensionContext

        ''' <summary>
        ''' Values the add-in keeps between runs. They live on the associated order, so every run for
        ''' the same order sees them; without an order the input keeps its own.
        ''' </summary>
        <Attributes.HideFormMember()> Public ReadOnly Property Session As Collections.Session
            Get
                If AssociatedOrderInfo IsNot Nothing AndAlso AssociatedOrderInfo.AssociatedOrder IsNot Nothing Then
                    Return AssociatedOrderInfo.AssociatedOrder.Session
                End If
                If _LocalSession Is Nothing Then _LocalSession = New Collections.Session
                Return _LocalSession
            End Get
        End Property

        ''' <summary>
        ''' The file name of the assembly that holds this input's class (an add-in's input lives in the add-in);
        ''' for an add-in compiled from a script, the script's file, which is compiled again when read back.
        ''' </summary>
        <Attributes.HideFormMember()> Public ReadOnly Property MappedAssemblyReferenceDLL As String
            Get
                Return If(Scripting.ScriptingHelper.GetSourceFile(Me.GetType.Assembly), Me.GetType.Assembly.ManifestModule.Name)
            End Get
        End Property

        ''' <summary>The full name of this input's class; with MappedAssemblyReferenceDLL enough to create it again.</summary>
        <Attributes.HideFormMember()> Public ReadOnly Property MappedAssemblyReferenceTypeName As String
            Get
                Return Me.GetType.FullName
            End Get
        End Property

        Public Overridable Property Symbol As String
        Public Overridable Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
        Public Overridable Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

        ''' <summary>The short description the host shows after the add-in's title.</summary>
        Public Overridable ReadOnly Property SubTitle As String
            Get
                Return GetAutoInputTitle()
            End Get
        End Property

        ''' <summary>
        ''' The title made from the input's settings: each readable value property that is neither
        ''' hidden from the form nor from the auto title, as "Name: value", joined with ", ".
        ''' </summary>
        Public Overridable Function GetAutoInputTitle() As String
            Dim parts As New List(Of String)
            For Each p In Me.GetType.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                If p.GetIndexParameters.Length > 0 OrElse Not p.CanRead Then Continue For
                If Not (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)) Then Continue For
                If Attribute.IsDefined(p, GetType(Attributes.HideFormMember), True) Then Continue For
                If Attribute.IsDefined(p, GetType(Attributes.HideSettingFromAddinAutoTitleDisplay), True) Then Continue For
                If p.DeclaringType Is GetType(InputSuperBase) OrElse p.DeclaringType Is GetType(Abstracts.BaseAbstract) OrElse p.DeclaringType Is GetType(Abstracts.SuperBaseAbstract) Then Continue For
                Dim v = p.GetValue(Me, Nothing)
                If v Is Nothing OrElse v.ToString = "" Then Continue For
                parts.Add(p.Name.Replace("_", " ") & ": " & v.ToString.Replace("_", " "))
            Next
            Return String.Join(", ", parts)
        End Function

        ''' <summary>True when the input asks for data the program may fetch (a symbol is set).</summary>
        Public Overridable Function IsSafeRequest() As Boolean
            Return Not String.IsNullOrWhiteSpace(Symbol)
        End Function

        ''' <summary>Checks the input for use inside a market condition; the problems found are returned.</summary>
        Public Overridable Function Validate(s As Abstracts.MarketCondition) As Abstracts.Errors
            Dim r As New Abstracts.Errors
            If Not IsValid() Then
                If Errors IsNot Nothing AndAlso Errors.HasErrors Then r.Add(Errors) Else r.Add("Check input")
            End If
            Return r
        End Function

        ''' <summary>Takes over the run context (connection, order, strategy, data route) of another input.</summary>
        Public Sub ConnectFrom(e As InputSuperBase)
            If e Is Nothing Then Return
            Me.garleDor = e.garleDor
            Me.AssociatedOrderInfo = e.AssociatedOrderInfo
            Me.StrategyID = e.StrategyID
            Me.RequestHint = e.RequestHint
            Me.PropertyExtensionContext = e.PropertyExtensionContext
            If e.DataSourceContext IsNot Nothing Then
                If Me.DataSourceContext Is Nothing Then Me.DataSourceContext = New Data.DataSourceContext
                Me.DataSourceContext.CopyFrom(e.DataSourceContext)
            End If
        End Sub

        ''' <summary>Tells the data form that the whole input changed.</summary>
        Public Sub NotifyFormChange()
            NotifyChange()
        End Sub

        ''' <summary>The icon file name the host shows for the add-in; by default its type name.</summary>
        Public Overridable Function GetIconName(a As AddinClassInfo) As String
            Return If(a IsNot Nothing AndAlso a.AddinType <> AddinClassInfo.EnumAddinType.None, a.AddinType.ToString, Me.GetType.Name)
        End Function

        ''' <summary>The image the data form shows beside the input; Nothing shows none.</summary>
        Public Overridable Function GetImageDisplayDetailsPerForm(a As AddinClassInfo) As ImageDisplayDetails
            Return Nothing
        End Function

        ''' <summary>True when the input's add-in can hand a value to a property extension.</summary>
        Public Overridable Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The value a property extension reads from this add-in's output: the output value named by
        ''' the extension's Output_Value_Key, else the output's first value.
        ''' </summary>
        Public Overridable Function GetPropertyExtensionOutputValue(e As Interfaces.IPropertyExtensionOutputValueInputType, o As OutputTechnicalBase) As Response.GenericResponse(Of Double)
            Dim r As New Response.GenericResponse(Of Double)
            If o Is Nothing Then
                r.AddError("No output to read a value from.")
                Return r
            End If
            Dim key As String = If(e Is Nothing, Nothing, e.Output_Value_Key)
            Dim v = o.GetOutputValue(key)
            If v.HasValue Then
                r.Data = v.Value
            Else
                r.AddError(If(key = Nothing, "The output holds no value.", "The output holds no value named " & key & "."))
            End If
            Return r
        End Function

        ''' <summary>True when the host must not run the strategy modules below this one.</summary>
        Public Overridable Function IgnoreProcessingChildStrategies() As Boolean
            Return False
        End Function

        ''' <summary>Lets go of the run context (connection, order); an input that holds more releases it too.</summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                _Connection = Nothing
                AssociatedOrderInfo = Nothing
            End If
        End Sub

        ''' <summary>A solid black pen of width 1, the default colour of a drawn line.</summary>
        Public Function GetDefaultPen() As System.Windows.Media.Pen
            Return GetPen(System.Windows.Media.Colors.Black, 1)
        End Function

        Public Function GetPen(c As System.Windows.Media.Color, Width As Double) As System.Windows.Media.Pen
            Return New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(c), Width)
        End Function

    End Class

End Namespace
