Imports System.Windows.Media

''' <summary>
''' Holds the settings for the quote data study. The bar interval, time span and flag color are
''' hidden from the form, and QuoteData never reads them. The price type picks a quote price rather
''' than a bar price.
''' </summary>
Public NotInheritable Class QuoteDataInput
    Inherits Addin.SignalInput

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

#Region "Hide Base Properties"
    <Attributes.HideFormMember> Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval
    <Attributes.HideFormMember> Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
    <Attributes.HideFormMember> Public Overloads Property Flag_Color As Color
#End Region

    <ComponentModel.DataAnnotations.Display(Description:="Specifies what type of price will be observed.")>
    Public Overloads Property Price_Type As Abstracts.CommonShared.EnumQuotePriceType

    <ComponentModel.DataAnnotations.Display(Name:="Pen Color", Order:=1000)>
    Public Property Period_Color As Pen = New Pen(New SolidColorBrush(Colors.Black), 1)

End Class
