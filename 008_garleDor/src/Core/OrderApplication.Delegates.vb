' Declares delegate signatures nested in OrderApplication for order, practice-order,
' option-configuration, intraday and file-save notifications, and adds a sealed serializable
' application type whose constructor passes its master application and data-store choice straight
' to its base.
Imports garleDor.Abstracts
Namespace Core
Partial Public NotInheritable Class OrderApplication
    Inherits BaseApplication

    Public Delegate Sub OnClearPracticeOrdersEventHandler()
    Public Delegate Sub OnIntradayDetailsUpdatedEventHandler(ByVal acct As String)
    Public Delegate Sub OnModifyOrderEventHandler(ByVal o As Order)
    Public Delegate Sub OnOptionConfigurationSavedEventHandler(ByVal t As OptionConfiguration)
    Public Delegate Sub OnOrderExecutedEventHandler(ByVal o As OrderList)
    ''' <summary>
    ''' Cancel is passed ByRef, so a handler's assignment to it is visible to whoever invoked the
    ''' delegate.
    ''' </summary>
    Public Delegate Sub OnRemovePracticeOrderOverLimitEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub On__Internal_Only_FileSaveEventHandler(ByVal sender As Object, ByVal e As EventArgs)

End Class
#Region "Unused Classes"
<Serializable()>
Public NotInheritable Class PinActionApplication
    Inherits GenericItemsApplication
    Public Sub New(ByVal m As MasterApplication, ByVal d As IOApplication.EnumDataStore)
        MyBase.New(m, d)
    End Sub
End Class

#End Region
End Namespace
