' Abstract input base for critical-point and vector-solution signals that exposes its own
' properties to a data form. A form asks GenerateMultipleProperties for the editable properties,
' each wrapped with this instance as its source, and GetAlternateDataBindingSource also returns
' this instance. GetPropertyInfoForCustomDatabinding and SetPropertyValue send lookups and writes
' through the shared helpers. Derived classes supply GetData and may override CanAddproperty or
' GetDataFormDisplayRules, using HandleCustomPoint to toggle critical-point fields.
Imports System.Reflection
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Interfaces

<Serializable>
Public MustInherit Class CriticalPointsAndVectorSolutionsInput_BaseClass
    Inherits LocalSignalInputBase
    Implements IDataFormAlternateDataBindingSource, IDataFormGenerateMultipleProperties, Interfaces.IGenerateDataFormDisplayRules

    Public MustOverride Function GetData(e As CriticalPointsAndVectorSolutionsInput) As SignalOutput

#Region "Init"

    ''' <summary>
    ''' Puts the whole list into the rule's show set only for Custom_Point_Index, and into the hide
    ''' set for every other type, so the same names are never both shown and hidden.
    ''' </summary>
    Friend Sub HandleCustomPoint(ByVal r As Rules.DataFormDisplayRule, ByVal list_criticalpoints As List(Of String), ByVal t As Simplifynet.SimplifyUtility.EnumCriticalPointType)

        Select Case t

            Case Simplifynet.SimplifyUtility.EnumCriticalPointType.Custom_Point_Index
                r.ShowProperties.AddRange(list_criticalpoints)

            Case Else
                r.HideProperties.AddRange(list_criticalpoints)

        End Select

    End Sub

#End Region

    ''' <summary>
    ''' Kept in the model but hidden from the form.
    ''' </summary>
    <Attributes.HideFormMember>
    Public Overrides Property Include As SignalOutputItem.BuySellInclusionFilter

    ''' <summary>
    ''' Filter used by GenerateMultipleProperties; only "Flag_Color" is excluded here, and
    ''' subclasses can exclude more.
    ''' </summary>
    Public Overridable Function CanAddproperty(PropertyName As String) As Boolean

        Select Case PropertyName
            Case "Flag_Color"
                Return False
            Case Else
                Return True
        End Select

    End Function

    ''' <summary>
    ''' Ignores p and walks every public property of the runtime type, so subclass properties are
    ''' included. It keeps those that pass CanReadWrite and CanAddproperty, and binds each shell to
    ''' Me.
    ''' </summary>
    Public Overridable Function GenerateMultipleProperties(ByVal p As PropertyInfo) As List(Of Data.PropertyInfoShell) Implements IDataFormGenerateMultipleProperties.GenerateMultipleProperties

        Dim l As New List(Of Data.PropertyInfoShell)

        For Each f As PropertyInfo In Me.GetType.GetProperties

            If SuperSubBaseAbstract.CanReadWrite(f) AndAlso CanAddproperty(f.Name) Then l.Add(New Data.PropertyInfoShell(f, Me))

        Next

        Return l

    End Function

    ''' <summary>
    ''' Bindings for every property target this instance itself.
    ''' </summary>
    Public Overridable Function GetAlternateDataBindingSource(ByVal p As PropertyInfo) As Object Implements IDataFormAlternateDataBindingSource.GetAlternateDataBindingSource
        Return Me
    End Function

    ''' <summary>
    ''' Returns an empty rule that neither shows nor hides anything; subclasses override it to react
    ''' to a property name.
    ''' </summary>
    Public Overridable Function GetDataFormDisplayRules(ByVal PropertyName As String) As Rules.DataFormDisplayRule Implements Interfaces.IGenerateDataFormDisplayRules.GetDataFormDisplayRules
        Return New Rules.DataFormDisplayRule
    End Function

    Public Overridable Function GetPropertyInfoForCustomDatabinding(ByVal SourceObject As Object, ByVal PropertyName As String) As PropertyInfo Implements IDataFormGenerateMultipleProperties.GetPropertyInfoForCustomDatabinding

        ' Any exception from the lookup is swallowed, and the function then returns Nothing.
        Try
            Return SuperSubBaseAbstract.GetPropertyInfo(SourceObject, PropertyName)
        Catch ex As Exception
        End Try

    End Function

    Public Overridable Sub SetPropertyValue(ByVal PropertyName As String, ByVal Value As Object) Implements IDataFormGenerateMultipleProperties.SetPropertyValue

        ' Exceptions from the base setter are swallowed, so the caller gets no sign that a write
        ' failed.
        Try
            MyBase.SetPropertyByName(PropertyName, Value)
        Catch ex As Exception
        End Try

    End Sub

End Class
