' Holds the settings for trailing a price tower order: trigger type, trail price, trail-by type, a
' linked flag and an optional custom trigger, beside a small item type that carries one price.
' Save and Load extend the base class's XML persistence, adding the custom trigger under the key
' "trigger" only when one is set, and rebuilding it from that element's first child. Shared
' helpers classify trigger types by matching text in the lowercased enum member name, so renaming
' enum members changes their answers.
Imports garleDor.Abstracts
Imports System.Xml.Linq

''' <summary>Represents a price tower item.</summary>
''' <remarks></remarks>
<Serializable> 
Public NotInheritable Class PriceTowerItem

    ''' <summary>
    ''' Instanatiates <c>PriceTowerItem</c> object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub
    Public Sub New(ThePrice As Decimal)
        MyBase.New()
        Me.Price = ThePrice
    End Sub

    Public Property Price As Decimal
End Class
<Serializable> 
Public NotInheritable Class PriceTowerTrailingOptions
    Inherits BaseAbstract

    ''' <summary>
    ''' Instanatiates <c>PriceTowerTrailingOptions</c> object.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
    End Sub

    Public Property TriggerType As OrderBase.EnumTriggerType = OrderBase.EnumTriggerType.NotSet
    Public Property TrailPrice As Decimal = 0D
    Public Property TrailByType As OrderBaseSupersub.EnumTrailByType = OrderBaseSupersub.EnumTrailByType.NotSet
    Public Property Linked As Boolean = True

    Public Overrides Function Save() As System.Xml.Linq.XElement
        Dim e = MyBase.Save()
        If HasCustomtrigger() Then DirectCast(CustomTrigger, SuperSubBaseAbstract).SaveToByKey(e, "trigger")
        Return e
    End Function
    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)
        ' FirstNode must be an element: an empty trigger element gives Nothing, which
        ' SetCustomTrigger ignores, while a text or comment node as first child makes DirectCast
        ' throw.
        If e.Element("trigger") IsNot Nothing Then SetCustomTrigger(DirectCast(e.Element("trigger").FirstNode, XElement))
    End Sub

    Public Property CustomTrigger As Addin.InputAndAddinReference

    Friend Shared Function TrailsAuto(e As OrderBase.EnumTriggerType) As Boolean
        ' Both substrings must appear somewhere in the name, in any order and any case.
        Return e.ToString.ToLower.Contains("auto") And e.ToString.ToLower.Contains("trail")
    End Function

    Friend Shared Function IsSpecialLimitType(e As OrderBase.EnumTriggerType) As Boolean
        ' A member named just "Limit" is excluded, since it both starts and ends with "limit". The
        ' same holds for "Stop" below, and for the plain stops StopMarket and StopLimit.
        Return e.ToString.ToLower.StartsWith("limit") AndAlso Not e.ToString.ToLower.EndsWith("limit")
    End Function
    Friend Shared Function IsSpecialStopType(e As OrderBase.EnumTriggerType) As Boolean
        Return e.ToString.ToLower.StartsWith("stop") AndAlso Not e.ToString.ToLower.EndsWith("stop") AndAlso e <> OrderBase.EnumTriggerType.StopMarket AndAlso e <> OrderBase.EnumTriggerType.StopLimit
    End Function

    Friend Shared Function Trails(e As OrderBase.EnumTriggerType) As Boolean
        Return e.ToString.ToLower.Contains("trail")
    End Function
    Friend Function HasTrails() As Boolean
        ' Every name TrailsAuto accepts also contains "trail", so this gives the same result as
        ' Trails alone.
        Return Trails(Me.TriggerType) Or TrailsAuto(Me.TriggerType)
    End Function

    Public Function HasCustomtrigger() As Boolean
        Return _CustomTrigger IsNot Nothing
    End Function
    Public Sub SetCustomTrigger(e As XElement)
        If e IsNot Nothing Then
            ' Each call replaces any existing trigger with a fresh one, while a Nothing element
            ' leaves the current trigger unchanged.
            _CustomTrigger = New Addin.InputAndAddinReference
            _CustomTrigger.Load(e)
        End If
    End Sub

End Class
