' Input class for a property extension that hides the interval, symbol and time span members from
' its input form, adds a check that a target property is set, rejects any child nodes, and offers
' a test for numeric reflected properties. IsValid clears and refills the shared Errors collection
' on each call. Dispose follows the usual two-overload pattern around one flag.
Imports garleDor.Addin
Imports garleDor.Data
Imports System.Reflection
Imports garleDor.Attributes

<Serializable()> Public Class LocalDataPropertyExtensionInputBase ' ADDIN - Add custom code for input here. 
    Inherits PropertyExtensionInput : Implements IDisposable

#Region "Addin Input"

#Region "Input form overrides - For C# compile compatibility visibility must be turned off in VB"
#Region "HIDE elements from this form"
    ''' <summary>
    ''' HideFormMember is applied to these three overrides so they do not appear as fields on the
    ''' input form.
    ''' </summary>
    <HideFormMember()> Public Overrides Property Interval() As HistQuoteDataBaseRequest.EnumBarInterval
    <HideFormMember()> Public Overrides Property Symbol() As String
    <HideFormMember()> Public Overrides Property Time_Span() As HistQuoteDataBaseRequest.EnumBarTimeSpan
#End Region
#End Region


#End Region

    Public Overrides Function IsValid() As Boolean
        ' Errors is emptied first so messages from an earlier check do not carry over; the result
        ' is True only when nothing was added in this call.
        Errors.Clear()
        If Target_Property = Nothing Then
            Errors.Add("Target property not set. Property extensions can only be set from a source strategy.")
        End If

        Return Not Errors.Any
    End Function

#Region "Is Number"
    Public Function IsANumberType(ByVal p As PropertyInfo) As Boolean
        ' Primitive types plus Decimal, which is not primitive, count as numbers; Char and Boolean
        ' are primitive too and are excluded next. Example: Integer, Double and Decimal give True;
        ' Boolean, Char and String give False.
        If p.PropertyType.IsPrimitive OrElse p.PropertyType Is GetType(Decimal) Then ' IS NUMBER
            If Not p.PropertyType Is GetType(Char) AndAlso Not p.PropertyType Is GetType(Boolean) Then ' IS NUMBER
                If Not p.PropertyType.IsEnum Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
#End Region


#Region "Validate"
    Public Overrides Function Validate(ByVal s As garleDor.Abstracts.MarketCondition) As garleDor.Abstracts.Errors
        Dim _errors As New Abstracts.Errors
        ' Any item under the market condition node yields one error, so an empty Errors result
        ' means the node is accepted.
        If s.Items.Count > 0 Then
            _errors.Add("This property extension can't have any child nodes.")
        End If
        Return _errors
    End Function
#End Region

#Region " "
    ''' <summary>
    ''' disposedValue is set on every call, so the instance counts as disposed after the first call
    ''' whatever disposing is.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub
#End Region

#Region " Dispose Pattern "

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Delegates to the overload with True, which sets the disposed flag.
        Dispose(True)
    End Sub
#End Region

#End Region

End Class
