' Carries a member's account identity for login, including names, serial number, member
' identifiers, MACID flag, broker and product licenses, and reports whether the broker setting
' allows multiple brokers.
Imports garleDor.License

Namespace Abstracts
<Serializable>
Public NotInheritable Class LoginCredentials
    Inherits BaseAbstract

    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property SerialNumber As String
    Public Property MemberGUID As String
    Public Property MemberID As Int64 = -1
    Public Property AdvisorAccounts As Integer
    Public Property MACID As String
    Public Property ValidateMACID As Boolean
    ''' <summary>
    ''' The integer 0 is stored as its string form.
    ''' </summary>
    Public Property BrokerID As String = 0
    Public Property MembershipDate As DateTime = Now
    Public Property ProductLicenses As New List(Of garleDorLicense)


    Friend Function CanAccessMulitpleBrokers() As Boolean
        ' True only when BrokerID equals zero, as the default does.
        Return BrokerID = 0
    End Function
End Class
End Namespace
