''' <summary>
''' Extensions that 008's Core and data providers call on framework and LIB types.
''' </summary>
Public Module ExtensionMethods

    ''' <summary>Whether the collection holds any market condition.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HasConditions(Conditions As System.Collections.ObjectModel.ObservableCollection(Of Abstracts.MarketCondition)) As Boolean
        Return Conditions IsNot Nothing AndAlso Conditions.Count > 0
    End Function

    ''' <summary>The element itself, so that a With block can hand on its own element.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Self(Element As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
        Return Element
    End Function

    ''' <summary>The price as a Decimal.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ConvertToDecimal(Value As Decimal) As Decimal
        Return Value
    End Function

    ''' <summary>Visible when True, else Collapsed (as UIHelper.ToVisibilityCollasped).</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToVisibilityCollasped(Value As Boolean) As Visibility
        Return UIHelper.ToVisibilityCollasped(Value)
    End Function

    ''' <summary>Gives the row the height Shown while the value is Visible, else the height Hidden.</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ShowHideRowDefinition(Row As RowDefinition, Value As Visibility, Shown As GridLength, Hidden As GridLength)
        Row.Height = If(Value = Visibility.Visible, Shown, Hidden)
    End Sub

End Module
