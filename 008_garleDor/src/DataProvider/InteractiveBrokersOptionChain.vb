Namespace DataProvider
''' <summary>
''' An option chain is a compilation of all the different options contracts
''' belongs to the same security, for particular expiration date.
''' <seealso cref="garleDor.Abstracts.OptionChain" />
''' </summary>
<Serializable()>
Public NotInheritable Class InteractiveBrokersOptionChain
    Inherits Abstracts.OptionChain
    ''' <summary>
    ''' Numeric identifiers of the call and put contracts, serialized with the chain.
    ''' </summary>
    Public Property callSymbolId As Integer
    Public Property putSymbolId As Integer
End Class
End Namespace
