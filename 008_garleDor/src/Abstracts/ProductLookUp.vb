' Describes security lookups. ProductLookUpRequest carries a company search term and a security
' type. ProductLookUp holds one matching symbol, exchange and company name, and can turn itself
' into a Quote marked as pending approval.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts

    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class ProductLookUpRequest
        Inherits SubscriptionObject

        Public Property company As String

        Public Property Type As ProductLookUp.EnumSecurityType = ProductLookUp.EnumSecurityType.na

    End Class

    <Serializable()>
    <Bindable(True)>
    Public NotInheritable Class ProductLookUp
        Inherits SubscriptionObject
        Implements garleDor.Interfaces.IConvertToQuote

        Public Overrides Function GetDefaultColumns() As List(Of String)
            ' The names must match property names exactly (symbol, companyName, exchange). A new
            ' list is built on each call, so callers can change it freely.
            Dim a As New List(Of String)
            a.Add("symbol")
            a.Add("companyName")
            a.Add("exchange")
            Return a
        End Function

        <Display(Name:="Symbol")>
        Public Property symbol As String

        <Display(Name:="Exchange")>
        Public Property exchange As String

        <Display(Name:="Company")>
        Public Property companyName As String

        <Display(AutoGenerateField:=False)>
        <Bindable(False)>
        Public Property securityType As EnumSecurityType = EnumSecurityType.na

        Public Function ConvertToQuote() As Quote Implements garleDor.Interfaces.IConvertToQuote.ConvertToQuote
            ' _securityType is the backing field of the securityType auto-property, so the quote
            ' receives the same type.
            Dim a As New Quote(symbol, _securityType)
            a.PendingApproval = True
            Return a
        End Function

        ''' <summary>
        ''' The integer values are set explicitly and 2 has no member, so renumbering or inserting
        ''' members would change what stored numbers map to.
        ''' </summary>
        Public Enum EnumSecurityType As Integer
            na = 0
            EQ = 1
            INDX = 3
            MF = 4
        End Enum

    End Class

End Namespace
