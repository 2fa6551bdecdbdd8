' Input settings for a workflow module target that is identified by a text key. Another module
' input matches this one when it reports the same key through IsModuleMatchByKey and also declares
' itself a target. GetSessionKeyName derives a form of that key without spaces. Validate requires
' the surrounding market condition to hold exactly one enabled child strategy. The symbol and bar
' settings are hidden from the form.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Attributes

<Serializable>
Public NotInheritable Class Flow_Switch_ModuleWithDataResultsInput
    Inherits Addin.StrategyUtilityInput
    Implements Interfaces.IDirectModuleBehaviorForAddin
    Implements Interfaces.IRequireDataReults

    Private Const defKey As String = "My Key"

    Private _Key As String = defKey

    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            ' For a String, comparing with Nothing is also true for an empty string, so both null
            ' and empty values fall back to the default key.
            If value = Nothing Then
                value = defKey
            End If
            _Key = value
        End Set
    End Property

    Public Overrides Function Validate(s As Abstracts.MarketCondition) As Abstracts.Errors
        Dim retVal As New Abstracts.Errors
        ' OrElse short-circuits, so an empty Items list fails on the count test before First is
        ' reached.
        If s.Items.Count <> 1 OrElse s.Items.First.IsEnabled = False Then
            retVal.Add("Module must contain one enabled child signal strategy.")
        End If
        Return retVal
    End Function

    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return False
    End Function

    Public Overrides Function GetIconName(ByVal a As Addin.AddinClassInfo) As String
        Return "Addin_Flow_Switch_Module_With_Data_Results.png"
    End Function

    <HideFormMember>
    Public Overrides Property Symbol As String

    <HideFormMember>
    Public Overrides Property Interval As Data.HistQuoteDataBaseRequest.EnumBarInterval

    <HideFormMember>
    Public Overrides Property Time_Span As Data.HistQuoteDataBaseRequest.EnumBarTimeSpan

    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean

        Return MyBase.IsValid
    End Function

    Public Function GetSessionKeyName() As String Implements Interfaces.IDirectModuleBehaviorForAddin.GetSessionKeyName
        ' For example, the default key "My Key" becomes "My_Key".
        Return Key.Replace(" ", "_")
    End Function

    Public Function IsModuleTarget() As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleTarget
        Return True
    End Function

    Public Function IsModuleMatch(e As Addin.InputBase) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatch
        ' Both CType calls require e to implement IDirectModuleBehaviorForAddin, and any other
        ' input throws an InvalidCastException.
        Return (CType(e, Interfaces.IDirectModuleBehaviorForAddin)).IsModuleMatchByKey(Me.Key) AndAlso (CType(e, Interfaces.IDirectModuleBehaviorForAddin)).IsModuleTarget
    End Function

    Public Function IsModuleMatchByKey(iKey As String) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatchByKey
        Return Abstracts.CommonShared.StringEquals(Me.Key, iKey)
    End Function

End Class
