Imports garleDor.Attributes
Imports garleDor.Rules
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports System.ComponentModel.DataAnnotations

<Serializable()>
Public NotInheritable Class OrderExpirationInput
    Inherits StrategyUtilityInput
    Implements IGenerateDataFormDisplayRules
#Region "Inputs"

    ''' <summary>
    ''' Hidden from the form, but OrderExpiration.GetData still uses this value for the quote
    ''' lookup.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Symbol As String

    ''' <summary>
    ''' Changing this value re-runs GetDataFormDisplayRules, which shows or hides
    ''' Expiration_Interval.
    ''' </summary>
    <FormDisplayTrigger>
    <Display(Description:="Specifies the unit to use when determining expiration.")>
    Public Property Expiration_Unit As StrategyUtilityOrderAdjustment.EnumExpirationType = StrategyUtilityOrderAdjustment.EnumExpirationType.Time_Added_To_Input_System_Date_Time

    <Display(Description:="Specifies the interval to use when determining the expiration. This setting is only optional when the corresponding unit is selected.")>
    Public Property Expiration_Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval = Data.HistQuoteDataBaseRequest.EnumBarInterval.One_Minute

    <Display(Description:="Specifies the amount to offset the expiration. All unit types are calculated by multiplying by the interval or time unit in minutes by the 'Expiration_Offset'.")>
    Public Property Expiration_Offset As Decimal = 1

#End Region

#Region "Form Control"
    ''' <summary>
    ''' Only a change to Expiration_Unit produces rules. Expiration_Interval is shown only for
    ''' Time_Added_To_Input_System_Date_Time and hidden for every other unit. The list called
    ''' PropertiesToHide feeds both branches.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As DataFormDisplayRule Implements IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim r As New DataFormDisplayRule
        Dim PropertiesToShow As New List(Of String)
        Dim PropertiesToHide As New List(Of String)
        Select Case PropertyName
            Case "Expiration_Unit"
                'Hide these

                PropertiesToHide.Add("Expiration_Interval")

                'Make Updates
                If Me.Expiration_Unit = StrategyUtilityOrderAdjustment.EnumExpirationType.Time_Added_To_Input_System_Date_Time Then
                    r.ShowProperties.AddRange(PropertiesToHide)
                Else
                    r.HideProperties.AddRange(PropertiesToHide)
                End If
        End Select
        Return r
    End Function
#End Region

#Region "Hide Inputs"

    ''' <summary>
    ''' The shortest timespan is one minute. Some Data Servers do support the 1-minute interval calendar day ranges but most Data Servers do not have the extra storage space to support it all.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    ''' <summary>
    ''' Data is stored in the Database by Minutes, Days, Weeks, or Months. This setting determines what unit the data is grouped by when generating output. 
    ''' Generally Minutes and Days are used for intraday results and Weeks and Months may used for EOD.
    ''' </summary>
    <HideFormMember()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
#End Region

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' Symbol is joined into the format text before formatting. With the defaults this
            ' gives Symbol & " AS(Time_Added_To_Input_System_Date_Time) S(1)   ".
            Return String.Format(Me.Symbol & " AS({0}) S({1})   ", Me.Expiration_Unit.ToString, Me.Expiration_Offset)
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
