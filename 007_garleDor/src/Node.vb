' Represents one vertex with position, timestamp, edge Length and vertex Angle, and also serves as
' a plain 2D vector when Graph computes angles. Abs, ScalProd and DistanceFrom supply the geometry
' for SetAngle and Graph's pruning. Resemblance scores how alike two vertices are by comparing
' their Length and Angle ratios.
Imports System.Xml.Linq


Public NotInheritable Class Node
    Inherits garleDor.Abstracts.BaseAbstract

    Public Sub New(ByVal e As XElement)
        ' Initialisation goes through the base class's LoadFromXMLPart on the element's text.
        LoadFromXMLPart(e.ToString)
    End Sub
    Public Sub New(ByVal _x As Single, ByVal _y As Single, ByVal d As Date)
        x = _x
        y = _y
        Me.Date = d
    End Sub

    ''' <summary>
    ''' Used by DeepCopy to carry the derived Length and Angle along with the position.
    ''' </summary>
    Public Sub New(ByVal _x As Single, ByVal _y As Single, ByVal length__1 As Single, ByVal angle__2 As Single, ByVal d As Date)
        x = _x
        y = _y
        Length = length__1
        Angle = angle__2
        Me.Date = d
    End Sub

    Private mAngle As Single
    Private mLength As Single
    Private mXPos As Single
    Private mYPos As Single
    Private mDate As Date
    Public Property Angle() As Single
        Get
            Return mAngle
        End Get
        Set(ByVal value As Single)
            mAngle = value
        End Set
    End Property
    Public Property Length() As Single
        Get
            Return mLength
        End Get
        Set(ByVal value As Single)
            mLength = value
        End Set
    End Property
    Public Property x() As Single
        Get
            Return mXPos
        End Get
        Set(ByVal value As Single)
            mXPos = value
        End Set
    End Property
    Public Property y() As Single
        Get
            Return mYPos
        End Get
        Set(ByVal value As Single)
            mYPos = value
        End Set
    End Property
    Public Property [Date]() As Date
        Get
            Return mDate
        End Get
        Set(ByVal value As Date)
            mDate = value
        End Set
    End Property
    Public Function Abs() As Single
        Return CSng(Math.Sqrt(x ^ 2 + y ^ 2))
    End Function
    ''' <summary>
    ''' Uses only its two arguments, never Me; (3,4)·(-3,4) gives 7.
    ''' </summary>
    Public Function ScalProd(ByVal v1 As Node, ByVal v2 As Node) As Single
        Return v1.x * v2.x + v1.y * v2.y
    End Function
    Public Function DistanceFrom(ByVal other As Node) As Single
        Return CSng(Math.Sqrt((x - other.x) ^ 2 + (y - other.y) ^ 2))
    End Function
    Private Function ConvToDeg(ByVal A As Double) As Double
        Return (A / (2 * Math.PI)) * 360
    End Function
    ''' <summary>
    ''' Uses the same formula as Graph.Finish but with caller-chosen neighbours, and leaves Length
    ''' alone; the dates given to the helper vectors do not affect the result.
    ''' </summary>
    Public Sub SetAngle(ByVal prevNode As Node, ByVal nextNode As Node)
        Dim VectorPrevToCurrent As Node = New Node(x - prevNode.x, y - prevNode.y, prevNode.Date)
        Dim VectorNextToCurrent As Node = New Node(x - nextNode.x, y - nextNode.y, prevNode.Date)
        Angle = ConvToDeg(Math.Acos(VectorPrevToCurrent.ScalProd(VectorPrevToCurrent, VectorNextToCurrent) / (VectorPrevToCurrent.Abs * VectorNextToCurrent.Abs)))
    End Sub
    ''' <summary>
    ''' Each ratio is folded to at most 1 by inversion, and 0.5 is added to both angles so a zero
    ''' angle cannot divide by zero. The angle score is doubled and capped, so any angle ratio of
    ''' 0.5 or more scores fully. With lengths 0.2 against 0.1 and angles 90 against 120: length
    ''' gives 2→0.5, angle gives 90.5/120.5≈0.75→1.5→1, and the result is 0.5.
    ''' </summary>
    Public Function Resemblance(ByVal test As Node) As Single

        Dim LengthResemblance As Single = Math.Abs(test.Length / Length)
        Dim AngleResemblance As Single = Math.Abs((test.Angle + 0.5F) / (Angle + 0.5F))

        If LengthResemblance > 1 Then LengthResemblance = 1 / LengthResemblance
        If AngleResemblance > 1 Then AngleResemblance = 1 / AngleResemblance
        AngleResemblance *= 2
        If AngleResemblance > 1 Then AngleResemblance = 1
        Return Math.Abs(LengthResemblance * AngleResemblance)
    End Function

End Class
