' Defines two bindable, serializable settings classes, one for the toolbar quote header and one
' for a time offset. Both use IEditableObject only as a hook: BeginEdit and CancelEdit are empty,
' and EndEdit raises OnEndEdit so listeners can react once an edit is committed.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Settings
''' <summary>
''' Markers class for settings for garleDor internal components 
''' </summary>
<Serializable> _
<Bindable(True)> _
Public NotInheritable Class ToolBarSettings : Inherits ConfigSetting
    Implements System.ComponentModel.IEditableObject
    Public Delegate Sub OnEndEditEventHandler()
    Public Event OnEndEdit As OnEndEditEventHandler

    ''' <summary>
    ''' The default quotes are read from MasterHolder.GetMaster.PrimaryProvider, so that provider must be
    ''' reachable whenever a ToolBarSettings is constructed.
    ''' </summary>
    Public Sub New()
        ' The header is shown by default, and the three quote fields start from the primary
        ' provider's QuoteDJI, QuoteNASD and QuoteSPX values.
        ShowQuoteHeader = True

        With MasterHolder.GetMaster.PrimaryProvider
            Quote1 = .QuoteDJI
            Quote2 = .QuoteNASD
            Quote3 = .QuoteSPX
        End With
    End Sub

    <Display(Name:="Display Quote Header",
    Description:="Determines if quote header is shown.")>
    Public Property ShowQuoteHeader As Boolean
    <Display(Name:="Quote 1",
    Description:="First quote shown on header.")>
    Public Property Quote1 As String
    <Display(Name:="Quote 2",
    Description:="Second quote shown on header.")>
    Public Property Quote2 As String
    <Display(Name:="Quote 3",
    Description:="Third quote shown on header.")>
    Public Property Quote3 As String

    Sub BeginEdit() Implements IEditableObject.BeginEdit
    End Sub

    Sub CancelEdit() Implements IEditableObject.CancelEdit
    End Sub

    Sub EndEdit() Implements IEditableObject.EndEdit
        ' Only this method raises OnEndEdit, so changes made through CancelEdit or outside an edit
        ' session raise no event.
        RaiseEvent OnEndEdit()
    End Sub
End Class

''' <summary>
''' Setting to match system time
''' </summary>
<Serializable> _
<Bindable(True)> _
Public NotInheritable Class TimeZoneSettings : Inherits ConfigSetting
    Implements System.ComponentModel.IEditableObject
    Public Delegate Sub OnEndEditEventHandler()
    Public Event OnEndEdit As OnEndEditEventHandler

    Public Sub New()
        ' Each new instance starts with Offset at -5, while SelectedIndex keeps its default of 0.
        Offset = -5
    End Sub

    Public Property SelectedIndex As Integer

    ''' <summary>
    ''' Offset carries a display name but an empty description.
    ''' </summary>
    <Display(Name:="Offset", Description:="")>
    Public Property Offset As Integer

    Sub BeginEdit() Implements IEditableObject.BeginEdit
    End Sub

    Sub CancelEdit() Implements IEditableObject.CancelEdit
    End Sub

    Sub EndEdit() Implements IEditableObject.EndEdit
        ' OnEndEdit is this class's own event, separate from the one declared on ToolBarSettings.
        RaiseEvent OnEndEdit()
    End Sub
End Class
End Namespace
