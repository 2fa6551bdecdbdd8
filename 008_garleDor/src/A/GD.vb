' Stores an FD key with an optional XML value and round-trips both through XML: Save appends the
' key's element, then a copy of Value; Load reads the first child into Key and the last, when two
' or more exist, into Value.
Imports garleDor
Imports garleDor.Abstracts


Namespace Global.A
Friend Class GD : Inherits BaseAbstract
#Region "Ctor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal o As XElement)
        ' Key must exist before Load, which loads into it rather than creating it.
        Key = New FD()
        Load(o)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        Key = New FD()
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal o As FD, ByVal e As XElement)
        Key = New FD()
        Key = o
        Value = e
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' serialize
    ''' </summary>
    Public Overrides Function Save() As XElement
        Dim e As XElement = MyBase.Save()
        e.Add(Key.Save())
        If (Value IsNot Nothing) Then e.Add(New XElement(Value))
        Return e
    End Function

    ''' <summary>
    ''' deserialize
    ''' </summary>
    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)
        Key.Load(e.Elements().First())
        ' With a single child the key was the only element, so Value keeps its earlier state.
        If (e.Elements().Count() > 1) Then Value = New XElement(e.Elements().Last())
    End Sub

#End Region

#Region "Properties"
    Public Property Key As FD

    Public Property Value As XElement
#End Region
End Class


End Namespace
