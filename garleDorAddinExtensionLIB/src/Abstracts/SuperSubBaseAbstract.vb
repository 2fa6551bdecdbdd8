Imports System.Reflection

Namespace Abstracts

    ''' <summary>
    ''' The layer between SuperBaseAbstract and BaseAbstract: the persistence helpers callers reach
    ''' through the type name (SuperSubBaseAbstract.GetPropertyInfo(o, name) ...) without an
    ''' instance, and reflection access to one property of this object.
    ''' </summary>
    <Serializable()> Public Class SuperSubBaseAbstract
        Inherits SuperBaseAbstract

        Private Const PropertyLookup As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy

        ''' <summary>The public instance property of o named MemberName (any case), or Nothing.</summary>
        Public Overloads Shared Function GetPropertyInfo(o As Object, MemberName As String) As PropertyInfo
            If o Is Nothing OrElse String.IsNullOrEmpty(MemberName) Then Return Nothing
            Return o.GetType().GetProperty(MemberName, PropertyLookup)
        End Function

        ''' <summary>The value of o's property MemberName, or Nothing when it can't be read.</summary>
        Public Overloads Shared Function GetValueByName(o As Object, MemberName As String) As Object
            Try
                Dim p = GetPropertyInfo(o, MemberName)
                If p Is Nothing Then Return Nothing
                Return p.GetValue(o, Nothing)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>Sets o's property MemberName from a value or its text, as Load does.</summary>
        Public Overloads Shared Sub SetPropertyByName(o As Object, MemberName As String, Value As Object)
            Dim owner = TryCast(o, SuperBaseAbstract)
            If owner Is Nothing Then owner = New SuperBaseAbstract
            owner.SetPropertyByName(o, MemberName, Value)
        End Sub

        ''' <summary>Adds to e an element named key that holds data, where LoadByKey reads it.</summary>
        Public Overloads Shared Sub SaveToByKey(e As XElement, key As String, data As XElement)
            Dim k As XElement = CreateNewXElement(key)
            k.Add(data)
            e.Add(k)
        End Sub

        ''' <summary>The element saved under key by SaveToByKey, or Nothing.</summary>
        Public Shared Function GetLoadByKey(e As XElement, key As String) As XElement
            If e Is Nothing OrElse e.Element(key) Is Nothing Then Return Nothing
            Return TryCast(e.Element(key).FirstNode, XElement)
        End Function

        ''' <summary>A new empty element with the given name.</summary>
        Public Shared Function CreateNewByName(Name As String) As XElement
            Return CreateNewXElement(Name)
        End Function

        ''' <summary>An object of the type its saved element names, loaded from that element.</summary>
        Public Overloads Shared Function CreateObjectInstance(e As XElement) As Object
            If e Is Nothing Then Return Nothing
            Dim o = CreateObjectInstance(e.Name.LocalName)
            If TypeOf o Is SuperBaseAbstract Then CType(o, SuperBaseAbstract).Load(e)
            Return o
        End Function

        Public Function GetValue(p As PropertyInfo) As Object
            Return p.GetValue(Me, Nothing)
        End Function

        Public Sub SetProperty(p As PropertyInfo, Value As Object)
            SetPropertyByName(Me, p.Name, Value)
        End Sub

        ''' <summary>Sets o's property p from a value or its text.</summary>
        Public Sub SetProperty(o As Object, p As PropertyInfo, Value As Object)
            SetPropertyByName(o, p.Name, Value)
        End Sub

        ''' <summary>Sets this object's property MemberName from a value or its text.</summary>
        Public Overloads Sub SetPropertyByName(MemberName As String, Value As Object)
            SetPropertyByName(Me, MemberName, Value)
        End Sub

    End Class

End Namespace
