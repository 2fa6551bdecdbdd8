' Configures a named decimal session value that a strategy step reads or writes. It hides the
' inherited chart fields (period, colour, offset, symbol, interval, time span) that do not apply.
' It checks that the session name is non-empty and free of spaces, and rejects Writing mode under
' a property-extension parent. The editing form shows Session_Value only when writing.
Imports garleDor.Enums
Imports garleDor.Attributes

<Serializable()>
Public NotInheritable Class SessionDecimalInput

    Inherits GenericTechincalInput
    Implements Interfaces.IGenerateDataFormDisplayRules

    Public Enum EnumMode
        Reading
        Writing
    End Enum

    <System.ComponentModel.DataAnnotations.Display(Description:="Resets Session after its conditions are true.")>
    Public Property Session_Name As String

    <FormDisplayTrigger>
    Public Property Mode As EnumMode

    Public Property Session_Value As Decimal

    <HideFormMemberAttribute()>
    Public Overrides Property Period_Color As System.Windows.Media.Pen

    <HideFormMemberAttribute()>
    Public Overrides Property Offset As Decimal

    <HideFormMemberAttribute()>
    Public Overrides Property Period As Integer

    <HideFormMemberAttribute()>
    Public Overrides Property Symbol As String

    <HideFormMemberAttribute()>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <HideFormMemberAttribute()>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return GetAutoInputTitle()
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Errors are cleared first, so each call reflects only the current name. An empty string also
    ''' counts as Nothing here, and only the space character is rejected. For example, "My Session"
    ''' fails while "My_Session" passes.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean

        Errors.Clear()

        If Session_Name = Nothing OrElse Session_Name.Contains(" ") Then
            Errors.Add("Session Name must not be empty or contain spaces.")
        End If

        Return Errors.Any = False
    End Function

    ''' <summary>
    ''' Any exception from reading the parent condition, such as s being Nothing, is recorded as an
    ''' error rather than thrown.
    ''' </summary>
    Public Overrides Function Validate(s As Abstracts.MarketCondition) As Abstracts.Errors

        Dim er As New Abstracts.Errors
        Try
            If s.ParentConditionType = Abstracts.MarketCondition.EnumConditionTypes.PropertyExtension Then
                If Mode = EnumMode.Writing Then
                    er.Add("This strategy's parent is a property extension type. Please set mode to reading.")
                End If
            End If
        Catch ex As Exception
            er.Add(ex)
        End Try

        Return er
    End Function

    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return True
    End Function

    Public Overrides Function GetPropertyExtensionOutputValue(e As Interfaces.IPropertyExtensionOutputValueInputType, o As Addin.OutputTechnicalBase) As Response.GenericResponse(Of Double)
        Return MyBase.GetPropertyExtensionOutputValue(e, o)
    End Function

    ''' <summary>
    ''' PropertyName is ignored, so every trigger yields the same rule: Session_Value is toggled on
    ''' only in Writing mode.
    ''' </summary>
    Public Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Dim dat As New Rules.DataFormDisplayRule

        dat.AddToogleType("Session_Value", Mode = EnumMode.Writing)


        Return dat
    End Function

End Class
