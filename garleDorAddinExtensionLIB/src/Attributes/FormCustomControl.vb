Namespace Attributes

    ''' <summary>
    ''' Asks the data form for a special control for the property (a code editor, a path button ...).
    ''' PropertyNameForControlStateManagement names the property of the same object that keeps the
    ''' control's own settings. The usage name is FormCustomControlAttribute, which derives from this class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class FormCustomControl : Inherits Attribute

        Public Enum EnumCustomControl
            [String]
            [Bool]
            HiddenString
            LongString
            LongStringFixed
            Calendar
            DecimalUpDown
            ButtonPathBasic
            CodeEditorCSharp
            VisualBasic
            Scripting
            ScriptingControl
            ScriptCode
            Settings
            Multiple
            ValueBenchmark
        End Enum

        Public Sub New(CustomControl As EnumCustomControl)
            Me.New(CustomControl, Nothing)
        End Sub

        Public Sub New(CustomControl As EnumCustomControl, PropertyNameForControlStateManagement As String)
            Me.CustomControl = CustomControl
            Me.PropertyNameForControlStateManagement = PropertyNameForControlStateManagement
        End Sub

        Public Property CustomControl As EnumCustomControl
        Public Property PropertyNameForControlStateManagement As String

        ''' <summary>
        ''' The property that keeps the control's state for the property p (a PropertyInfo or a
        ''' PropertyInfoShell); Nothing when the attribute names none.
        ''' </summary>
        Public Function GetPropertyNameForControlStateManagement(p As Object) As String
            If String.IsNullOrEmpty(PropertyNameForControlStateManagement) OrElse p Is Nothing Then Return PropertyNameForControlStateManagement
            Return PropertyNameForControlStateManagement.Replace("{0}", CStr(p.Name))
        End Function

    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class FormCustomControlAttribute : Inherits FormCustomControl

        Public Sub New(CustomControl As EnumCustomControl)
            MyBase.New(CustomControl)
        End Sub

        Public Sub New(CustomControl As EnumCustomControl, PropertyNameForControlStateManagement As String)
            MyBase.New(CustomControl, PropertyNameForControlStateManagement)
        End Sub

    End Class

End Namespace
