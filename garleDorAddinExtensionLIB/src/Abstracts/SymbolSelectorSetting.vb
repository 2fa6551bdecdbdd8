Namespace Abstracts

    ''' <summary>
    ''' How an order picks its symbol: from a symbol selector add-in (Addin with its Input) or
    ''' directly (DirectQuote), and which symbols to avoid (already pending, in the queue or held).
    ''' </summary>
    <Serializable()> Public Class SymbolSelectorSetting
        Inherits BaseAbstract

        Public Property Enabled As Boolean
        Public Property ApplySymbolDirectly As Boolean
        Public Property HasSymbolsToProccess As Boolean
        Public Property AvoidOrderPendingWithSameSymbol As Boolean
        Public Property AvoidOrdersInQueueWithSameSymbol As Boolean
        Public Property AvoidOrderPositionsWithSameSymbol As Boolean
        Public Property DirectQuote As Quote
        Public Property Addin As Addin.AddinClassInfo
        Public Property Input As Addin.SymbolSelectorInput

        ''' <summary>How the final symbols are chosen (the input's filter).</summary>
        Public ReadOnly Property Filter As Addin.SymbolSelectorInput.EnumFinalSymbolSelectionFilterType
            Get
                ' With no Input, Filter gives the enum's default value rather than failing.
                Return If(Input Is Nothing, Nothing, Input.Filter)
            End Get
        End Property

        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save()
            ' Each nested object is written only when set, under its own key element, so Load can
            ' tell an absent part from an empty one.
            If DirectQuote IsNot Nothing Then SaveToByKey(x, "DirectQuote", DirectQuote.Save)
            If Addin IsNot Nothing Then SaveToByKey(x, "Addin", Addin.Save)
            If Input IsNot Nothing Then
                Dim i = Input.Save
                ' The input's assembly and type names are stored as attributes on its element next
                ' to its data, because Load rebuilds Input through
                ' CreateObjectInstanceFromMappedAssemblyReference rather than creating a fixed
                ' type.
                i.SetAttributeValue("MappedAssemblyReferenceDLL", Input.MappedAssemblyReferenceDLL)
                i.SetAttributeValue("MappedAssemblyReferenceTypeName", Input.MappedAssemblyReferenceTypeName)
                SaveToByKey(x, "Input", i)
            End If
            Return x
        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)
            Dim q = GetLoadByKey(e, "DirectQuote")
            ' A missing key sets the property to Nothing, so loading into a reused object clears
            ' an old DirectQuote instead of keeping it.
            DirectQuote = If(q Is Nothing, Nothing, New Quote)
            If q IsNot Nothing Then DirectQuote.Load(q)
            Dim a = GetLoadByKey(e, "Addin")
            Addin = If(a Is Nothing, Nothing, New Addin.AddinClassInfo)
            If a IsNot Nothing Then Addin.Load(a)
            ' If the built object is not a SymbolSelectorInput, the TryCast leaves Input as
            ' Nothing.
            Input = If(e.Element("Input") Is Nothing, Nothing, TryCast(CreateObjectInstanceFromMappedAssemblyReference("Input", e), Addin.SymbolSelectorInput))
        End Sub

    End Class

End Namespace
