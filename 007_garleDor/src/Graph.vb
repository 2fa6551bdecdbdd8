' Holds a shape as an ordered list of Nodes forming a closed loop, where the last vertex wraps to
' the first. Finish derives each vertex's edge length to its successor and its angle in degrees,
' and NormLength rescales the lengths to fractions of the perimeter. Process prunes near-straight
' vertices and vertices crowded near their predecessor until nothing changes, then normalises.
' Check scores two graphs by sliding one over the other and multiplying Node.Resemblance values.
' The shared factories build a ChartPattern, call Finish and then NormLength, and Load/Save
' round-trip the nodes through XML.
Imports System.Xml.Linq


Public Class Graph
    Inherits garleDor.Abstracts.BaseAbstract

    Private PatternGraph As Graph
    Private TestGraph As Graph
    Private TempGraph As Graph
    Private ResultGraph As Graph

    ''' <summary>
    ''' Requires a "Nodes" child element, which Save always writes; its children are read back in
    ''' document order.
    ''' </summary>
    Public Overrides Sub Load(e As XElement)
        MyBase.Load(e)
        Nodes.Clear()
        Dim x As XElement = e.Element("Nodes")
        For Each item In x.Elements()
            Nodes.Add(New Node(item))
        Next

    End Sub

    Public Overrides Function Save() As XElement
        Dim e As XElement = MyBase.Save()
        Dim n As XElement = CreateNewByName("Nodes")
        For Each item In Nodes
            n.Add(item.Save)
        Next
        e.Add(n)
        Return e
    End Function

    ''' <summary>
    ''' Builds fresh Node objects carrying position, Length, Angle and Date, so simplifying the copy
    ''' leaves this graph untouched; Matchings is not copied.
    ''' </summary>
    Public Function DeepCopy() As Graph
        Dim g As Graph = New Graph
        g.Nodes = New List(Of Node)
        For i As Integer = 0 To Nodes.Count - 1
            g.Nodes.Add(New Node(Nodes(i).x, Nodes(i).y, Nodes(i).Length, Nodes(i).Angle, Nodes(i).Date))
        Next
        Return g
    End Function

    ''' <summary>
    ''' Replaces the list without raising NodesCleared, so code holding the old list still sees the
    ''' old nodes.
    ''' </summary>
    Public Sub Reset()
        Nodes = New List(Of Node)
    End Sub

    Public Event AfterNodeAdded(ByVal n As Node)
    Public Event NodesCleared()

    ''' <summary>
    ''' Coordinates are multiplied by Scale before simplifying, because Process uses a fixed
    ''' distance of 30; the surviving nodes are divided back. With Scale 100, a point at (0.5, 0.2)
    ''' becomes node (50, 20) and returns as (0.5, 0.2). Finish and NormLength move no points, so
    ''' only removals change the output.
    ''' </summary>
    Public Shared Function GetSimplifiedPoints(ByVal l As List(Of garleDorPoint), ByVal Scale As Integer, ByVal SimplifyFactor As Integer) As List(Of garleDorPoint)
        Dim Net As ChartPattern = New ChartPattern
        For Each item In l
            Net.Nodes.Add(New Node(CSng(item.X * Scale), CSng(item.Y * Scale), item.YToDate))
        Next
        If SimplifyFactor > 0 Then
            For i As Integer = 1 To SimplifyFactor
                Net.Process()
            Next
        End If
        Net.Finish()
        Net.NormLength()
        Return Net.Nodes.Select(Function(n) New garleDorPoint(n.x / Scale, n.y / Scale)).ToList
    End Function

    ''' <summary>
    ''' Nodes are added by reference, so Finish and NormLength overwrite Length and Angle on the
    ''' caller's own objects.
    ''' </summary>
    Public Shared Function CreateGraph(ByVal l As List(Of Node)) As ChartPattern
        Dim Net As ChartPattern = New ChartPattern
        For Each item In l
            Net.Nodes.Add(item)
        Next
        Net.Finish()
        Net.NormLength()
        Return Net
    End Function

    Public Shared Function CreateGraph(ByVal l As List(Of PointF)) As ChartPattern
        Dim Net As ChartPattern = New ChartPattern
        For Each item In l
            Net.Nodes.Add(New Node(item.X, item.Y, Now))
        Next
        Net.Finish()
        Net.NormLength()
        Return Net
    End Function

    Public Sub New()
        Nodes = New List(Of Node)
    End Sub
    Public Sub Init()
    End Sub

    ''' <summary>
    ''' Starts each alignment at 100 and multiplies in one Resemblance factor (at most 1) per
    ''' aligned pair, halving once for each surplus node of the longer graph. For example, with a
    ''' 3-node pattern and a 4-node test at shift 1, test nodes 1,2,3 meet pattern nodes 0,1,2, and
    ''' the fourth step halves the score, so the result is at most 50. Equal counts incur no
    ''' penalty, and two empty graphs return 0.
    ''' </summary>
    Public Shared Function Check(ByVal origpattern As Graph, ByVal origtest As Graph) As Double
        Dim MaxMaching As Double = 0
        If origtest.Nodes.Count >= origpattern.Nodes.Count Then
            ' Find Maximum Matching
            For i As Integer = 0 To origtest.Nodes.Count - 1
                Dim TempMatching As Double = 100
                Dim testpattern = origtest.DeepCopy
                For j As Integer = 0 To testpattern.Nodes.Count - 1
                    If j >= origpattern.Nodes.Count Then
                        TempMatching *= 0.5
                    Else
                        Dim val As Double = testpattern.Nodes((j + i) Mod testpattern.Nodes.Count).Resemblance(origpattern.Nodes(j Mod origpattern.Nodes.Count))
                        TempMatching *= val
                    End If
                Next
                If TempMatching > MaxMaching Then
                    MaxMaching = TempMatching
                End If
            Next
        Else
            ' Find Maximum Matching
            For i As Integer = 0 To origpattern.Nodes.Count - 1
                Dim TempMatching As Double = 100
                Dim testpattern = origpattern.DeepCopy
                For j As Integer = 0 To origpattern.Nodes.Count - 1
                    If j >= origtest.Nodes.Count Then
                        TempMatching *= 0.5
                    Else
                        Dim val As Double = testpattern.Nodes((j + i) Mod testpattern.Nodes.Count).Resemblance(origtest.Nodes(j Mod origtest.Nodes.Count))
                        TempMatching *= val
                    End If
                Next
                If TempMatching > MaxMaching Then
                    MaxMaching = TempMatching
                End If
            Next
        End If
        Return MaxMaching
    End Function

    ''' <summary>
    ''' Strict bounds for treating a vertex as nearly straight; Acos yields 0–180, so only the
    ''' 155–180 part is reachable.
    ''' </summary>
    Private MinAngle As Single = 155
    Private MaxAngle As Single = 205

    Public Nodes As List(Of Node) = New List(Of Node)
    Public Matchings As Double()

    ''' <summary>
    ''' Length is the distance to the successor. Angle is taken between current−prev and
    ''' current−next, so collinear points give 180 and sharper turns give less. For prev (0,0),
    ''' current (10,0), next (20,0), the vectors are (10,0) and (-10,0), giving 180; with next at
    ''' (10,10) the result is 90. A neighbour equal to the node makes the quotient 0/0, and Angle
    ''' becomes NaN.
    ''' </summary>
    Public Sub Finish()
        For i As Integer = 0 To Nodes.Count - 1
            Dim nextNode As Node
            Dim prevNode As Node
            If i = Nodes.Count - 1 Then
                nextNode = Nodes.Item(0)
            Else
                nextNode = Nodes.Item(i + 1)
            End If
            If i = 0 Then
                prevNode = Nodes.Item(Nodes.Count - 1)
            Else
                prevNode = Nodes.Item(i - 1)
            End If
            Dim VectorPrevToCurrent As Node = New Node(Nodes.Item(i).x - prevNode.x, Nodes.Item(i).y - prevNode.y, Nodes.Item(i).Date)
            Dim VectorNextToCurrent As Node = New Node(Nodes.Item(i).x - nextNode.x, Nodes.Item(i).y - nextNode.y, Nodes.Item(i).Date)

            Nodes.Item(i).Length = Math.Sqrt((nextNode.x - Nodes(i).x) ^ 2 + (nextNode.y - Nodes(i).y) ^ 2)


            Nodes.Item(i).Angle = ConvToDeg(Math.Acos(VectorPrevToCurrent.ScalProd(VectorPrevToCurrent, VectorNextToCurrent) / (VectorPrevToCurrent.Abs * VectorNextToCurrent.Abs)))

        Next
    End Sub
    ''' <summary>
    ''' Radians to degrees; π gives 180.
    ''' </summary>
    Private Function ConvToDeg(ByVal A As Double) As Double
        Return (A / (2 * Math.PI)) * 360
    End Function
    ''' <summary>
    ''' Divides every length by their sum so they add up to 1, which makes Resemblance's length
    ''' ratios scale-free; a zero total yields NaN lengths.
    ''' </summary>
    Public Sub NormLength()
        Dim NormedLength As Single = 0
        For i As Integer = 0 To Nodes.Count - 1
            NormedLength += Nodes(i).Length
        Next
        For i As Integer = 0 To Nodes.Count - 1
            Nodes(i).Length = Nodes(i).Length / NormedLength
        Next
    End Sub

    ''' <summary>
    ''' Recomputes geometry, then repeats two sweeps until a whole pass removes nothing, never
    ''' shrinking below 2 nodes: first near-straight vertices, then vertices within 30 units of
    ''' their predecessor. Lengths end as perimeter fractions.
    ''' </summary>
    Public Sub Process()

        Finish()
        Dim removed As Boolean = True
        Dim i As Integer = 0
        While removed
            removed = False
            i = 0
            While i < Nodes.Count
                If Nodes.Count <= 2 Then Exit While
                Dim prevNode As Node
                If i = 0 Then
                    prevNode = Nodes.Item(Nodes.Count - 1)
                Else
                    prevNode = Nodes.Item(i - 1)
                End If
                If Nodes(i).Angle > MinAngle AndAlso Nodes(i).Angle < MaxAngle Then
                    ' The predecessor takes over the removed node's successor, so its angle is
                    ' recomputed against those new neighbours and its length absorbs the removed
                    ' edge. For (0,0),(10,0),(20,0), the middle node is dropped and node 0's
                    ' length becomes 10+10=20. Decrementing i re-examines the node that slid into
                    ' slot i.
                    Nodes((i - 1 + Nodes.Count) Mod Nodes.Count).SetAngle(Nodes((i - 2 + Nodes.Count) Mod Nodes.Count), Nodes((i + 1) Mod Nodes.Count))
                    prevNode.Length += Nodes(i).Length
                    Nodes.RemoveAt(i)
                    i -= 1
                    removed = True
                End If
                i += 1
            End While
            ' A close, near-straight node is spared once and sets the flag, so the next close node
            ' is removed whatever its angle; a node far from its predecessor clears the flag.
            Dim prev_removed As Boolean = False
            i = 0
            While i < Nodes.Count
                If Nodes.Count <= 2 OrElse Nodes.Count = 1 Then Exit While
                Dim prevNode As Node
                If i = 0 Then
                    prevNode = Nodes.Item(Nodes.Count - 1)
                Else
                    prevNode = Nodes.Item(i - 1)
                End If
                If Nodes(i).DistanceFrom(prevNode) < 30 Then
                    If Nodes(i).Angle > MinAngle AndAlso Nodes(i).Angle < MaxAngle AndAlso Not prev_removed Then
                        prev_removed = True
                    Else
                        Dim n1 As Node
                        Dim n2 As Node
                        If i <= 1 Then
                            n1 = Nodes.Item(Nodes.Count - (2 - i))
                        Else
                            n1 = Nodes.Item(i - 2)
                        End If
                        If i >= Nodes.Count - 2 Then
                            n2 = Nodes.Item(Nodes.Count - 1 - i)
                        Else
                            n2 = Nodes.Item(i + 2)
                        End If
                        prevNode.SetAngle(n1, n2)
                        ' Leaves the predecessor's angle measured against i-2 and i+1, its
                        ' neighbours once node i is gone.
                        Nodes((i - 1 + Nodes.Count) Mod Nodes.Count).SetAngle(Nodes((i - 2 + Nodes.Count) Mod Nodes.Count), Nodes((i + 1) Mod Nodes.Count))
                        ' The last node is never removed in this sweep, though its predecessor's
                        ' angle was still recomputed above.
                        If i <> Nodes.Count - 1 Then
                            ' The predecessor's length grows by the gap to the removed node plus
                            ' that node's own length.
                            prevNode.Length += (Nodes(i).DistanceFrom(prevNode) + Nodes(i).Length)
                            Nodes.RemoveAt(i)
                            removed = True
                            ' Becomes 0 after the increment, so the scan restarts from the first
                            ' node after every removal.
                            i = -1
                        End If
                    End If
                Else
                    prev_removed = False
                End If
                i += 1
            End While
        End While
        NormLength()
    End Sub

    ''' <summary>
    ''' AfterNodeAdded fires only through AddNode; the factories' direct Nodes.Add calls raise
    ''' nothing.
    ''' </summary>
    Public Sub AddNode(ByVal n As Node)
        Nodes.Add(n)
        RaiseEvent AfterNodeAdded(n)
    End Sub

    Public Sub Clear()

        Nodes.Clear()
        RaiseEvent NodesCleared()
    End Sub

End Class
