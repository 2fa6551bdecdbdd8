Imports garleDor.Interfaces

''' <summary>
''' Tool host of ConditionForm_Advanced (UIApplication.EnumTools.Conditions_Manager): MarketToolsWorkspace creates it by
''' name and puts it into a gsWindow; the layout is the view's own.
''' </summary>
Partial Public NotInheritable Class gsTT_Conditions_Manager
    Inherits UserControl
    Implements ILayout, IWindowsSetup, ISubscribe, IDisposable

    Public Property ItemGUID As String = Guid.NewGuid.ToString Implements ISubscribe.ItemGUID

    ''' <summary>The view shows copies of the program's global and custom conditions; its changes are written back to them.</summary>
    Public Sub New()
        InitializeComponent()
        ConditionForm_Advanced1.LoadConditionsFromMaster()
    End Sub

    Private Sub ConditionForm_Advanced1_OnSave() Handles ConditionForm_Advanced1.OnSave, ConditionForm_Advanced1.OnConditionChanged
        With MasterHolder.GetMaster.Applications.Conditions
            .ConditionRoot = CType(ConditionForm_Advanced1.RootCondition.Copy, Abstracts.MarketCondition)
            .SyncGlobalConditions()
            .SaveChanges()
        End With
    End Sub

    Public ReadOnly Property WindowSetup As Abstracts.WindowsSetup Implements IWindowsSetup.WindowSetup
        Get
            Return New Abstracts.WindowsSetup With {.Width = 600, .Height = 450, .MinWidth = 200, .MinHeight = 150, .CanResize = True, .SavesToLayout = True, .Title = "Conditions Manager"}
        End Get
    End Property

    Public Sub LoadLayout(e As XElement) Implements ILayout.LoadLayout
        ConditionForm_Advanced1.LoadLayout(e)
    End Sub

    Public Sub SaveLayout(e As XElement) Implements ILayout.SaveLayout
        ConditionForm_Advanced1.SaveLayout(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ConditionForm_Advanced1.Dispose()
    End Sub
End Class
