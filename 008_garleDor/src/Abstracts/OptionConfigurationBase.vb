' Models option order configuration as a tree of nodes, each holding child nodes in Items and
' tagged by ConditionGroup. CanAdd fixes which groups may nest under which: the root takes option
' and stock legs, and each leg takes only its own rule type. Add gives a child a per-group
' sequence number and places it after its last sibling of the same group. Load and Save turn the
' tree into XML and back, recursing through the children. The title helpers build display text
' from the group name, OrderIndex and task description, and the dialog filters offer
' *.OptionOrderType files.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Web
Imports System.Xml.Linq
Imports garleDor.Interfaces.Trading
Imports sapphire_windows

Namespace Abstracts
<Serializable()>
<Bindable(True)>
Public Class OptionConfigurationBase
    Inherits BaseAbstract

    Implements Interfaces.IOpenDialogFilter
    Implements Interfaces.ISaveDialogFilter

    Public Event OnPropertyChange()
    Private _OrderIndex As Integer = 0
    Public Event UpdateParent()

    ''' <summary>
    ''' Lets a child node ask its listeners to refresh the parent.
    ''' </summary>
    Public Sub NotifyUpdateParent()
        RaiseEvent UpdateParent()
    End Sub

    <Attributes.HideFormMember>
    Public Property OrderIndex As Integer
        Get
            Return _OrderIndex
        End Get
        Set(value As Integer)
            _OrderIndex = value
            Me.NotifyChange("OrderIndex")
        End Set
    End Property

    Public Function GetSaveDialogFilter() As List(Of DialogFilter) Implements Interfaces.ISaveDialogFilter.GetSaveDialogFilter
        Dim a = New List(Of DialogFilter)
        a.Add(New DialogFilter("*.OptionOrderType",
                               "Option Order Form Configuration"))

        Return a
    End Function

    Public Function GetOpenDialogFilter() As List(Of DialogFilter) Implements Interfaces.IOpenDialogFilter.GetOpenDialogFilter
        Dim a = New List(Of DialogFilter)
        a.Add(New DialogFilter("*.OptionOrderType",
                               "Option Order Form Configuration"))

        Return a
    End Function

    ''' <summary>
    ''' Decides by this node's own group which child groups it accepts; any group not listed returns
    ''' False.
    ''' </summary>
    Public Overridable Function CanAdd(e As OptionConfigurationBase) As Boolean
        Select Case ConditionGroup
            Case EnumOptionConfigurationType.enum_OptionConfiguration

                ' The root accepts only option legs and stock legs.
                Return e.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg OrElse
                       e.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg

            Case EnumOptionConfigurationType.enum_OptionConfiguration_Leg_Container
                Return CBool(CType(Me, OptionConfigurationLegContainer).Contains)

            Case EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg
                Return e.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Stock_Leg_Rule

            Case EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg
                Return e.ConditionGroup = EnumOptionConfigurationType.enum_OptionConfiguration_Option_Leg_Rule

        End Select

        Return False
    End Function

    ''' <summary>
    ''' Children that fail CanAdd are dropped with no error.
    ''' </summary>
    Public Sub Add(e As OptionConfigurationBase)
        If CanAdd(e) Then
            ' The number is taken before the insert, so e is not counted: with two option legs
            ' already present, a third gets OrderIndex 3.
            e.OrderIndex = GetOrderIndex(e)

            Items.Insert(GetReplaceIndex(e), e)
        End If
    End Sub

    Private Property _Items As ObservableCollection(Of OptionConfigurationBase)

    ''' <summary>
    ''' Created on first access, so callers never see Nothing.
    ''' </summary>
    Public ReadOnly Property Items As ObservableCollection(Of OptionConfigurationBase)
        Get
            If _Items Is Nothing Then _Items = New ObservableCollection(Of OptionConfigurationBase)

            Return _Items
        End Get
    End Property

    Public Sub New(e As XElement)
        Load(e)
    End Sub

    Public Sub New()

    End Sub

    Friend Overridable Function IsRootSystemType() As Boolean
        Return False
    End Function

    Public Enum EnumOptionConfigurationType
        enum_OptionConfiguration
        enum_OptionConfiguration_Option_Leg
        enum_OptionConfiguration_Stock_Leg
        enum_OptionConfiguration_Option_Leg_Rule
        enum_OptionConfiguration_Stock_Leg_Rule
        enum_OptionConfiguration_Leg_Container
    End Enum


    Public Overridable Property ConditionGroup As EnumOptionConfigurationType = EnumOptionConfigurationType.enum_OptionConfiguration

    Public Overrides Sub Load(e As XElement)
        ' Clearing first keeps a second Load on the same object from appending duplicate children.
        Items.Clear()

        MyBase.Load(e)

        Try
            If e.Element("Items") IsNot Nothing Then

                For Each el In e.Element("Items").Elements
                    ' Each child element is rebuilt as its own object, which loads its own Items
                    ' in turn, so the whole subtree is restored.
                    Items.Add(SuperSubBaseAbstract.CreateObjectInstance(el))
                Next
            End If

        Catch
            Throw
        End Try


    End Sub

    Public Overrides Function Save() As XElement
        Dim t = MyBase.Save

        ' The Items element is written only when there are children, which Load allows for by
        ' checking that Items exists.
        If Items.Count > 0 Then
            Dim i = SuperSubBaseAbstract.CreateNewByName("Items")

            For Each l In Items
                i.Add(l.Save)
            Next

            t.Add(i)
        End If


        Return t

    End Function

    Public Overridable Function GetTaskDescription() As String
        Return Nothing
    End Function

    Public Overridable Function GetBaseTitle() As String
        ' Strips the shared prefix and turns underscores into spaces, so
        ' enum_OptionConfiguration_Option_Leg becomes " Option Leg" with a leading space.
        Return ConditionGroup.ToString.Replace("enum_OptionConfiguration", "").Replace("_", " ")
    End Function

    ''' <summary>
    ''' The root shows its own Title, a container shows its task description, and any other node
    ''' gets a numbered title such as " Option Leg 2 - desc".
    ''' </summary>
    Public Function GetAutoTitleOrTitle() As String
        Select Case ConditionGroup
            Case EnumOptionConfigurationType.enum_OptionConfiguration
                Return CType(Me, OptionConfiguration).Title
            Case EnumOptionConfigurationType.enum_OptionConfiguration_Leg_Container
                Return GetTaskDescription()
        End Select

        Dim tsk = GetTaskDescription()
        Return String.Format("{0} {1}{2}", GetBaseTitle, OrderIndex, If(tsk = Nothing, "", " - " & tsk))
    End Function

    Private Function GetOrderIndex(A As OptionConfigurationBase) As Integer
        If Items.Count > 0 Then
            ' Counts existing children of the same group and adds one; an empty list gives 1.
            Return Items.Sum(Function(i) If(i.ConditionGroup = A.ConditionGroup, 1, 0)) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Returns the slot just after the last child of the same group, or the end of the list if
    ''' there is none: adding an option leg to [OptLeg, OptLeg, StockLeg] gives 2.
    ''' </summary>
    Private Function GetReplaceIndex(A As OptionConfigurationBase) As Integer
        If Items.Count > 0 Then

            Dim i As OptionConfigurationBase = Items.LastOrDefault(Function(r) r.ConditionGroup = A.ConditionGroup)

            If i Is Nothing Then
                Return Items.Count
            Else
                Return Items.IndexOf(i) + 1
            End If

        Else
            Return Items.Count
        End If

    End Function

    Public Function IsLeg() As Boolean
        Return TypeOf Me Is OptionConfigurationLegBase
    End Function

End Class

End Namespace
