' Holds a single practice-processes flag for the settings data form and raises OnEndEdit when the
' form commits an edit; BeginEdit and CancelEdit do nothing.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Attributes

Namespace Settings
<Serializable>
<Bindable(True)>
Public NotInheritable Class SystemProcessesSettings
    Inherits ConfigSetting
    Implements IEditableObject

    Event OnEndEdit()

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        RaiseEvent OnEndEdit()
    End Sub

    ''' <summary>
    ''' The name reads as disabling, so True is the setting that turns practice processes off.
    ''' </summary>
    <Display(Description:="Enables / disables practice trading operations and processes.")>
    Property Disable_Practice_Processes As Boolean
End Class
End Namespace
