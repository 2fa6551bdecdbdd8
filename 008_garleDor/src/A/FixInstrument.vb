Namespace Global.A
''' <summary>
''' The instrument of an order message (FIXML Instrmt). Sym, Desc, SecTyp, CFI and MatDt read and
''' write Symbol, SymbolDescription, SecurityType, CFICode and MaturityDate.
''' </summary>
Friend Class FixInstrument
    Inherits BrokerXmlMessage

    ''' <summary>
    ''' Each short-named alias shares its tag with the stored property, so Load fills Symbol whether
    ''' the element carries Sym or Symbol as an attribute.
    ''' </summary>
    <FixTag(55)> Public Property Symbol As String
    <FixTag(55)> Public Property Sym As String
        Get
            Return Me.Symbol
        End Get
        Set(value As String)
            Me.Symbol = value
        End Set
    End Property

    <FixTag(107)> Public Property SymbolDescription As String
    <FixTag(107)> Public Property Desc As String
        Get
            Return Me.SymbolDescription
        End Get
        Set(value As String)
            Me.SymbolDescription = value
        End Set
    End Property

    ''' <summary>
    ''' NoneSet stays until a value matches: Load picks the member whose name ends in the wire code,
    ''' so SecTyp="OPT" gives Option_OPT and an unknown code leaves NoneSet.
    ''' </summary>
    <FixTag(167)> Public Property SecurityType As EnumSecurityType = EnumSecurityType.NoneSet
    <FixTag(167)> Public Property SecTyp As EnumSecurityType
        Get
            Return Me.SecurityType
        End Get
        Set(value As EnumSecurityType)
            Me.SecurityType = value
        End Set
    End Property
    Enum EnumSecurityType
        NoneSet = 999
        CommonStock_CS = 1
        Option_OPT = 2
        NotSupported = 1000
    End Enum

    <FixTag(461)> Public Property CFICode As String
    <FixTag(461)> Public Property CFI As String
        Get
            Return Me.CFICode
        End Get
        Set(value As String)
            Me.CFICode = value
        End Set
    End Property

    <FixTag(541)> Public Property MaturityDate As String
    <FixTag(541)> Public Property MatDt As String
        Get
            Return Me.MaturityDate
        End Get
        Set(value As String)
            Me.MaturityDate = value
        End Set
    End Property

    ''' <summary>
    ''' Parsed as an invariant-culture Decimal, so an unparsable value leaves it at 0.
    ''' FixOrder.StrikePrice reads and writes this field.
    ''' </summary>
    <FixTag(202)> Public Property StrkPx As Decimal

    ''' <summary>
    ''' Stays none until SetOptionTypeBasedOnSymbolDescription finds a call or a put.
    ''' </summary>
    Public Property OptionType As garleDor.Abstracts.OptionChainBase.EnumchainType = garleDor.Abstracts.OptionChainBase.EnumchainType.none

    Friend Function IsOption() As Boolean
        Return Me.SecurityType = EnumSecurityType.Option_OPT
    End Function

    ''' <summary>
    ''' Call_ or Put_ from the description ("... Call", "... Put"), else from the CFI code (OC, OP).
    ''' </summary>
    Friend Sub SetOptionTypeBasedOnSymbolDescription()
        ' Appending an empty string turns Nothing into "", so a missing description or CFI code
        ' cannot throw here.
        Dim s = (Me.SymbolDescription & "").ToUpperInvariant
        ' The call test runs first, so a description with both words gives Call_. When neither
        ' test matches, OptionType keeps its old value.
        If s.Contains("CALL") OrElse (Me.CFICode & "").StartsWith("OC") Then
            Me.OptionType = garleDor.Abstracts.OptionChainBase.EnumchainType.Call_
        ElseIf s.Contains("PUT") OrElse (Me.CFICode & "").StartsWith("OP") Then
            Me.OptionType = garleDor.Abstracts.OptionChainBase.EnumchainType.Put_
        End If
    End Sub

    ''' <summary>The date part of MaturityDate ("2013-1-19T00:00:00.000-05:00" gives 19 Jan 2013).</summary>
    Friend Function MaturityDateToDate() As Date
        ' Only the part before T is used, so the time and offset are dropped. An empty or undashed
        ' value leaves too few parts and throws.
        Dim d = (Me.MaturityDate & "").Split("T"c)(0).Split("-"c)
        Return New Date(CInt(d(0)), CInt(d(1)), CInt(d(2)))
    End Function

End Class
End Namespace
