''' <summary>
''' Marks a workflow target that other inputs can locate by key. Flow_Switch_ModuleInput implements
''' the direct module interface and always reports itself as a target. It also turns Key into a
''' session key name. It counts another input as a match when that input accepts this Key and is
''' itself a target. Flow_Switch_Module.GetData does no work beyond validation: it returns a single
''' True status for valid input and errors otherwise.
''' </summary>
<Serializable>
Public NotInheritable Class Flow_Switch_ModuleInput
    Inherits garleDor.Addin.StrategyUtilityInput
    Implements Interfaces.IDirectModuleBehaviorForAddin

    ''' <summary>
    ''' This constant is shared by the field initialiser and the setter, so a cleared Key always
    ''' falls back to the same name.
    ''' </summary>
    Const defKey As String = "My Key"

    Private _Key As String = defKey
    Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            ' Nothing and "" both compare equal to Nothing with =, so an emptied Key reverts to
            ' defKey.
            If value = Nothing Then value = defKey
            _Key = value
        End Set
    End Property

#Region "LogicEngine"
#Region "Validate object"
    Public Overrides Function SupportsPropertyExtensionOutputValuefeatures() As Boolean
        Return False
    End Function
#End Region
    Public Overrides Function GetIconName(a As Addin.AddinClassInfo) As String
        Return "Addin_Flow_Switch_Module.png"
    End Function
#End Region

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Symbol As String

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Interval As garleDor.Data.HistQuoteDataBaseRequest.EnumBarInterval

    <Attributes.HideFormMemberAttribute>
    Public Overrides Property Time_Span As garleDor.Data.HistQuoteDataBaseRequest.EnumBarTimeSpan
#Region "GUI specific"
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return MyBase.GetAutoInputTitle
        End Get
    End Property
#End Region

    Public Overrides Function IsSafeRequest() As Boolean
        'Return False to display an overlay mask in order to warn about critical changes i.e. changing an ESL script
        Return True
    End Function

    Public Overrides Function IsValid() As Boolean
        Return MyBase.IsValid
    End Function

    Public Function GetSessionKeyName() As String Implements Interfaces.IDirectModuleBehaviorForAddin.GetSessionKeyName
        Return Me.Key.Replace(" ", "_")
    End Function

    Public Function IsModuleTarget() As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleTarget
        Return True
    End Function

    Public Function IsModuleMatch(e As Addin.InputBase) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatch
        ' Both casts need e to implement the module interface; otherwise CType throws
        ' InvalidCastException. The key test runs first, and AndAlso skips IsModuleTarget when it
        ' fails.
        Return CType(e, Interfaces.IDirectModuleBehaviorForAddin).IsModuleMatchByKey(Me.Key) AndAlso CType(e, Interfaces.IDirectModuleBehaviorForAddin).IsModuleTarget()
    End Function

    Public Function IsModuleMatchByKey(iKey As String) As Boolean Implements Interfaces.IDirectModuleBehaviorForAddin.IsModuleMatchByKey
        ' Matching uses the raw Key, not the underscored session name. The shared StringEquals
        ' helper therefore decides whether keys that differ in spacing or case match.
        Return Abstracts.CommonShared.StringEquals(Me.Key, iKey)
    End Function

End Class

<Serializable>
Public NotInheritable Class Flow_Switch_Module
    Inherits garleDor.Addin.StrategyUtilityBase

#Region "Component"
#Region "Component Designer"

    Public Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
        Get
            Return New garleDor.Addin.AddinClassInfo With {
                    .Title = "[i] Module",
                    .UniqueGUID = "6DEE471-7CBD-4C44-B9E6-57AE4B312160",
                    .Description = "Used to define a workflow target.",
                    .AddinType = Addin.AddinClassInfo.EnumAddinType.Strategy_Utility,
                    .Version = 1,
                    .Released = #5/10/2018#
             }
        End Get
    End Property

#End Region


#End Region

    Public Overloads Function GetData(e As Flow_Switch_ModuleInput) As garleDor.Addin.StrategyUtilityOutput
        Dim output As New garleDor.Addin.StrategyUtilityOutput

        ' A valid input yields exactly one True status item. An invalid one yields errors only,
        ' with "Check input" added if the input supplied none.
        If e.IsValid Then
            output.Add(New garleDor.Addin.StrategyUtilityItemStatus(True))
            Return output
        Else
            output.Errors.Clear()
            output.Errors.Add(e.Errors)
            If Not output.Errors.HasErrors Then output.Errors.Add("Check input")
            Return output
        End If
    End Function

End Class
