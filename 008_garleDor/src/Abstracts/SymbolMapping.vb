Namespace Abstracts
    ''' <summary>
    ''' One entry of the Interactive Brokers symbol map: the program's name for a TWS contract
    ''' (AliasSymbolName), the contract itself (DataObject, saved as the entry's first child
    ''' element), its tick size and multiplier, and an optional rule that rolls a futures local
    ''' symbol (AutoSymbolHelper).
    ''' </summary>
    <Serializable()>
    Public Class SymbolMapping
        Inherits BaseAbstract

        Public Property AliasSymbolName As String
        Public Property MinTick As Decimal
        Public Property Multiplier As Decimal
        Public Property AutoSymbolHelper As String
        Public DataObject As IBApi.Contract

        Public Sub New()
        End Sub

        Public Sub New(e As XElement)
            Load(e)
        End Sub

        Public Sub AppendDataObject(o As IBApi.Contract)
            DataObject = o
        End Sub

        Public Overrides Function Save() As XElement
            Dim x = MyBase.Save
            If DataObject IsNot Nothing Then x.AddFirst(SaveShallow(DataObject))
            Return x
        End Function
    End Class
End Namespace
