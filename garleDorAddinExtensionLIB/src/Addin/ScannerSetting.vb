Namespace Addin

    ''' <summary>
    ''' A saved screener set-up (*.ids_ScannerSetting): the scanner's catalogue entry and its input.
    ''' </summary>
    <Serializable()> Public Class ScannerSetting : Inherits Abstracts.BaseAbstract

        ''' <summary>
        ''' Not serialized: Save writes only ProviderInfo and Input, so a loaded setting keeps
        ''' Provider as Nothing until the host sets it again.
        ''' </summary>
        <NonSerialized()> Private _Provider As Provider.ScannerProvider

        Public Property ProviderInfo As AddinClassInfo
        Public Property Input As Provider.ScannerProviderInput

        ''' <summary>The loaded scanner (not saved).</summary>
        Public Property Provider As Provider.ScannerProvider
            Get
                Return _Provider
            End Get
            Set(value As Provider.ScannerProvider)
                _Provider = value
            End Set
        End Property

        ''' <summary>True when a scanner and its input are set.</summary>
        Public Function HasSettings() As Boolean
            ' Provider is not checked, so a setting read back from a file can pass before its
            ' scanner is loaded.
            Return ProviderInfo IsNot Nothing AndAlso Input IsNot Nothing
        End Function

        Public Overrides Function Save() As XElement
            Dim r As XElement = MyBase.Save()
            If ProviderInfo IsNot Nothing Then r.Add(New XElement("ProviderInfo", ProviderInfo.Save()))
            If Input IsNot Nothing Then
                Dim i As XElement = Input.Save()
                ' The assembly file and class name are stored beside the input's XML so that Load
                ' can recreate the concrete input class, not just the base type.
                i.SetAttributeValue("MappedAssemblyReferenceDLL", Input.MappedAssemblyReferenceDLL)
                i.SetAttributeValue("MappedAssemblyReferenceTypeName", Input.MappedAssemblyReferenceTypeName)
                r.Add(New XElement("Input", i))
            End If
            Return r
        End Function

        Public Overrides Sub Load(e As XElement)
            If e Is Nothing Then Return
            MyBase.Load(e)
            ' Save wraps the catalogue entry inside a "ProviderInfo" element, so its first child
            ' is the entry itself; when the element is missing or empty, the current ProviderInfo
            ' is kept.
            If e.Element("ProviderInfo") IsNot Nothing AndAlso e.Element("ProviderInfo").Elements.Any Then
                ProviderInfo = New AddinClassInfo
                ProviderInfo.Load(e.Element("ProviderInfo").Elements.First)
            End If
            If e.Element("Input") IsNot Nothing AndAlso e.Element("Input").Elements.Any Then
                ' TryCast leaves Input as Nothing when the object built from the "Input" element
                ' is not a ScannerProviderInput.
                Input = TryCast(CreateObjectInstanceFromMappedAssemblyReference("Input", e), Provider.ScannerProviderInput)
            End If
        End Sub

    End Class

End Namespace
