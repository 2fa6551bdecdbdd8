' Code-behind for a panel that edits the inputs of one selected add-in reference through the
' AddinSettings form. SetAddinToConfigure either unbinds the form and shows a prompt title, or
' lazily creates the reference's Input, picks the input's own editor when it offers one, and binds
' it. Form changes are re-raised as OnDataChanged, and properties marked
' ReservedHiddenUntilShownAttribute are hidden as the form adds them.
Imports System.Reflection
Imports garleDor.Addin

Public NotInheritable Class TriggerConfiguration
    Implements IDisposable

    Enum EnumDisplayMode
        FullDisplay
        Formula_Input
    End Enum

    Friend Addins_In_View As List(Of InputAndAddinReference)
    Friend Master As Core.MasterApplication
    Friend DisplayMode As EnumDisplayMode = EnumDisplayMode.FullDisplay
    Friend Addin As InputAndAddinReference
    Private HadEvents As Integer

    Public Event OnDataChanged(ByVal e As Object)
    Public Shadows Event OnAddItemComplete()
    Public Shadows Event OnRemoveItemComplete()
    Public Shadows Event OnBeforeAdd()
    Public Event OnAddItem(ByVal r As InputAndAddinReference)
    Public Event OnRemoveItem(ByVal a As InputAndAddinReference)
    Public Shadows Event OnBeforeRemove()

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Sub Init()

    End Sub

    Friend IgnoreHidesAtChartConfigurationAttribute As Boolean

    Public Sub SetAddinToConfigure(ByVal a As InputAndAddinReference)
        Try
            ' Passing Nothing unbinds the form but leaves Me.Addin pointing at the previously
            ' configured reference.
            If a Is Nothing Then
                Me.AddinSettings.DataFormItem = Nothing
                Me.AddinInfoHelper1.SetTitle("Select indicator(s) charted to edit settings")
            Else
                Me.Addin = a
                ' Input is created only on the first selection of a reference; later selections
                ' bind the same object again.
                If a.Input Is Nothing Then a.Input = MasterHolder.GetMaster.Applications.Strategy.GetAddinInputObject(a.Addin)
                Me.AddinSettings.LoadAnyPublicProperty = True
                Me.AddinSettings.ValidatePropertyBeforeAdding = True
                ' A runtime type check: when the input supplies its own editor it is used,
                ' otherwise CustomForm is reset so an editor from a previously selected add-in is
                ' not carried over.
                If GetType(Interfaces.IHaveCustomUserInputInterface).IsAssignableFrom(a.Input.GetType) Then
                    Me.AddinSettings.CustomForm = CType(a.Input, Interfaces.IHaveCustomUserInputInterface).GetCustomUserInputInterface
                Else
                    Me.AddinSettings.CustomForm = Nothing
                End If
                Me.AddinSettings.DataFormItem = a.Input
                a.UpdateTitle()
                Me.AddinInfoHelper1.SetAddin(a.Addin)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AddinSettings_OnDataChanged(data As Object) Handles AddinSettings.DataChanged
        RaiseEvent OnDataChanged(data)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        ' The first call decides: Master is released only if that call has disposing True, and
        ' disposedValue is set either way so every later call does nothing.
        If Not disposedValue Then
            If disposing Then
                Me.Master = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub ChartConfigurationWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

    Private Sub IsPropertyVisibleEventHandler(ByVal item As Object, ByVal prop As System.Reflection.PropertyInfo, ByRef visible As Boolean) Handles AddinSettings.OnBeforeAdd
        ' Starts visible and turns it off when the property carries
        ' ReservedHiddenUntilShownAttribute; the True argument makes IsDefined also check
        ' inherited declarations.
        visible = True
        visible = visible And Not Attribute.IsDefined(prop, GetType(Attributes.ReservedHiddenUntilShownAttribute), True)
    End Sub

End Class
