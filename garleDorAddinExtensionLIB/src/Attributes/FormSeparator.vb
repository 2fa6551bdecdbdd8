Namespace Attributes

    ''' <summary>
    ''' Starts a titled section on the data form above the property it marks. An expandable section
    ''' can be folded; a spacer-only separator draws a gap without starting a section.
    ''' The usage name is FormSeparatorAttribute, which derives from this class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormSeparator : Inherits Attribute

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        Public Sub New(Title As String)
            Me.Title = Title
            Me.Expandable = True
        End Sub

        Public Property Title As String
        Public Property Expandable As Boolean
        Public Property IsSpacerOnly As Boolean
        ''' <summary>True puts the separator below its property instead of above it.</summary>
        Public Property ShowBelow As Boolean

    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormSeparatorAttribute : Inherits FormSeparator

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(Title As String)
            MyBase.New(Title)
        End Sub

    End Class

End Namespace
