' Groups legs of one kind under a folder node. Contains records which leg type it holds, and
' ConditionGroup marks it as a container. Its task description serves as its title, and it counts
' as valid only when it holds at least one child.
Imports System.ComponentModel

Namespace Abstracts
<Serializable()>
<Bindable(True)>
Public NotInheritable Class OptionConfigurationLegContainer
    Inherits OptionConfigurationBase

    ''' <summary>
    ''' Leaves ConditionGroup at the base default, the root group, unless it is set later.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(r As EnumOptionConfigurationType)
        Contains = r
        ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Leg_Container
    End Sub

    <Attributes.HideFormMember>
    Public Property Contains As EnumOptionConfigurationType

    ''' <summary>
    ''' Any Contains value other than option or stock legs is shown as "Folder".
    ''' </summary>
    Public Overrides Function GetTaskDescription() As String
        Select Case Contains
            Case EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg : Return "Option Legs"
            Case EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg : Return "Stock Legs"
        End Select

        Return "Folder"
    End Function

    Public Overrides Function IsValid() As Boolean
        ' Cleared first so errors from an earlier check do not remain.
        Errors.Clear()
        If Items.Count = 0 Then Errors.Add("Must have at least one leg")

        Return Not Errors.HasErrors
    End Function

End Class
End Namespace
