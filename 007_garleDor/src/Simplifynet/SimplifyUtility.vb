' Reduces a sequence of garleDorPoint values to fewer points, then picks characteristic points out
' of such lists. Simplify first drops points that lie within the tolerance of the last kept point.
' It then runs an iterative Douglas-Peucker pass on the squared tolerance and normalizes the
' result through DataHelper. Next it stamps each point with the angle in degrees and the share of
' total length of its segment, and finally denormalizes. GetPointBySelection and Get_Point search
' such lists by date, angle sign, angle similarity or position from the end.
Imports garleDor.Simplifynet
Imports System.Collections.Generic

Namespace Simplifynet

Public NotInheritable Class SimplifyUtility
#Region "Simplify Object"
    ''' <summary>
    ''' Only points dated strictly before i are searched. Among matches, the last one in input order
    ''' wins, which is the latest only when the input is sorted by date. No match, or a selection
    ''' value without a Case, returns Nothing.
    ''' </summary>
    Public Shared Function GetPointBySelection(ByVal points As IEnumerable(Of garleDorPoint), ByVal i As garleDorPoint, ByVal s As SelectionSolutions) As garleDorPoint
        Dim Result As garleDorPoint
        Dim ReturnedPoints As List(Of garleDorPoint) = points.Where(Function(x) x.Date < i.Date).ToList
        Select Case s
            Case SelectionSolutions.Last_Similar_Angle
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsSimilarAngle(i))
            Case SelectionSolutions.Last_Similar_Angle_Above
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsSimilarAngle(i) AndAlso x.Y > i.Y)
            Case SelectionSolutions.Last_Similar_Angle_Below
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsSimilarAngle(i) AndAlso x.Y < i.Y)
            Case SelectionSolutions.Last_Non_Similar_Angle
                Result = ReturnedPoints.LastOrDefault(Function(x) Not x.IsSimilarAngle(i))
            Case SelectionSolutions.Last_Non_Similar_Angle_Above
                Result = ReturnedPoints.LastOrDefault(Function(x) Not x.IsSimilarAngle(i) AndAlso x.Y > i.Y)
            Case SelectionSolutions.Last_Non_Similar_Angle_Below
                Result = ReturnedPoints.LastOrDefault(Function(x) Not x.IsSimilarAngle(i) AndAlso x.Y < i.Y)
            Case SelectionSolutions.Last_Down_Swing_Below
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsNegativeAngle AndAlso x.Y < i.Y)
            Case SelectionSolutions.Last_Up_Swing_Below
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsPositiveAngle AndAlso x.Y < i.Y)
            Case SelectionSolutions.Last_Down_Swing_Above
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsNegativeAngle AndAlso x.Y > i.Y)
            Case SelectionSolutions.Last_Up_Swing_Above
                Result = ReturnedPoints.LastOrDefault(Function(x) x.IsPositiveAngle AndAlso x.Y > i.Y)
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' Squared Euclidean distance, so callers can compare against a squared tolerance without
    ''' taking a root. For example, (0,0) and (3,4) give 25.
    ''' </summary>
    Private Shared Function GetSquareDistance(A As garleDorPoint, B As garleDorPoint) As Double
        Dim DX As Double = A.X - B.X, DY As Double = A.Y - B.Y
        Return DX * DX + DY * DY
    End Function
    ''' <summary>
    ''' Squared distance from A to segment B-C. T projects A onto the line through B and C: T&gt;1
    ''' uses C, T&lt;=0 uses B, and otherwise the point B+T*(C-B) is used. When B and C coincide,
    ''' the distance to B is returned. Example: A=(1,1), B=(0,0), C=(2,0) gives T=0.5, nearest point
    ''' (1,0), result 1.
    ''' </summary>
    Private Shared Function GetSquareSegmentDistance(A As garleDorPoint, B As garleDorPoint, C As garleDorPoint) As Double
        Dim X As Double = B.X, Y As Double = B.Y, DX As Double = C.X - X, DY As Double = C.Y - Y
        If Not DX.Equals(0) OrElse Not DY.Equals(0) Then
            Dim T = ((A.X - X) * DX + (A.Y - Y) * DY) / (DX * DX + DY * DY) : If T > 1 Then
                X = C.X
                Y = C.Y
            ElseIf T > 0 Then
                X += DX * T
                Y += DY * T
            End If
        End If
        DX = A.X - X
        DY = A.Y - Y
        Return DX * DX + DY * DY
    End Function

    ''' <summary>
    ''' Keeps the first point and each later point farther than the tolerance from the last kept
    ''' point. With tolerance 0.3 (squared 0.09), a point 0.2 away from the last kept one is
    ''' dropped.
    ''' </summary>
    Private Shared Function SimplifyRadialDist(points As IEnumerable(Of garleDorPoint), sqTolerance As Double) As List(Of garleDorPoint)
        ' basic distance-based simplification
        Dim prevPoint = points(0), newPoints = New List(Of garleDorPoint) From {prevPoint}, point As garleDorPoint
        For i = 1 To points.Count - 1
            point = points(i)
            If GetSquareDistance(point, prevPoint) > sqTolerance Then
                newPoints.Add(point)
                prevPoint = point
            End If
        Next
        ' Adds the final input point when it was not already the last kept point. With a single
        ' input point, point stays Nothing and nothing is added.
        If point IsNot Nothing AndAlso Not prevPoint.Equals(point) Then
            newPoints.Add(point)
        End If
        Return newPoints
    End Function

    ' simplification using optimized Douglas-Peucker algorithm with recursion elimination
    Private Shared Function SimplifyDouglasPeucker(points As IEnumerable(Of garleDorPoint), sqTolerance As Double) As List(Of garleDorPoint)
        ' Iterative Douglas-Peucker. The indexes list serves as a stack of (first, last) pairs,
        ' and markers flags each index to keep. Each pass puts the index of the point farthest
        ' from the first-last chord into stack. If that point's squared distance exceeds
        ' sqTolerance, it is marked and both halves are queued. The loop ends once the list is
        ' empty and last becomes Nothing.
        Dim len As Int32 = points.Count
        Dim markers(len - 1) As Int32?
        Dim first As Int32? = 0
        Dim last As Int32? = len - 1
        Dim stack As Int32? = 0
        Dim indexes As New List(Of Int32?)
        Dim newPoints As New List(Of garleDorPoint)

        ' Marks both endpoints, so the first and last input points are always kept.
        markers(first.Value) = InlineAssignHelper(markers(last.Value), 1)
        While last IsNot Nothing
            Dim maxSqDist As Double = 0

            ' When first and last are adjacent, this range is empty, maxSqDist stays 0 and nothing
            ' is queued.
            For i = first + 1 To last - 1
                Dim sqDist = GetSquareSegmentDistance(points(i), points(first), points(last))
                If sqDist > maxSqDist Then
                    stack = i
                    maxSqDist = sqDist
                End If
            Next

            If maxSqDist > sqTolerance Then
                markers(stack.Value) = 1
                ' Pushed as first, stack, stack, last. The next two pops therefore take last and
                ' then stack as the new first, so the right half is processed before the left.
                ' Pushing four values at a time keeps the count even.
                indexes.AddRange({first, stack, stack, last})
            End If

            ' Pops last and then first; an empty list sets last to Nothing, which ends the loop.
            If indexes.Count > 0 Then
                last = indexes(indexes.Count - 1)
                indexes.RemoveAt(indexes.Count - 1)
            Else
                last = Nothing
            End If

            If indexes.Count > 0 Then
                first = indexes(indexes.Count - 1)
                indexes.RemoveAt(indexes.Count - 1)
            Else
                first = Nothing
            End If
        End While

        ' Collects the marked points in index order, so the output preserves input order.
        For i = 0 To len - 1
            If markers(i) IsNot Nothing Then newPoints.Add(points(i))
        Next

        Return newPoints
    End Function

    ''' <summary>
    ''' The tolerance is in the same units as X and Y and is squared before use, so every comparison
    ''' is made on squared distances.
    ''' </summary>
    Public Shared Function Simplify(points As IEnumerable(Of garleDorPoint), Optional tolerance As Double = 0.3) As List(Of garleDorPoint)
        ' points must already be a List(Of garleDorPoint), because CType does not convert other
        ' sequences.
        Return Simplify(New SimplifyArgument With {.Tolerance = tolerance, .Points = CType(points, List(Of garleDorPoint))})
    End Function
    ' both algorithms combined for awesome performance
    Public Shared Function Simplify(e As SimplifyArgument) As List(Of garleDorPoint)
        ' Missing or empty input returns a new empty list before any normalization.
        If e.Points Is Nothing OrElse e.Points.Count = 0 Then
            Return New List(Of garleDorPoint)
        End If

        Dim sqTolerance As Double = e.Tolerance * e.Tolerance
        ' Overwrites e.Points. After the next line, the caller's argument object holds the
        ' Douglas-Peucker output instead of the original list.
        e.Points = SimplifyRadialDist(e.Points, sqTolerance)
        e.Points = SimplifyDouglasPeucker(e.Points, sqTolerance)
        Dim result = DataHelper.NormalizeFromDataPoint(e.Points, True)
        ' Angles and lengths are computed on the output of NormalizeFromDataPoint, before
        ' DeNormalizeListOfgarleDorPoint runs.
        ApplyAngleAndLengthCalculations(result.Points)
        DataHelper.DeNormalizeListOfgarleDorPoint(result)
        Return result.Points
    End Function

    ''' <summary>
    ''' Assigns value to the ByRef target and returns it, which lets the Douglas-Peucker setup mark
    ''' both endpoints in one statement.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Point i gets the length and angle of the segment to point i+1, and point i+1 receives the
    ''' same values. The next iteration overwrites them, except on the last point, which keeps the
    ''' final segment's values. Example: (0,0),(3,4) gives both points length 5 and angle about
    ''' 53.13. Lists shorter than two points are left untouched and are not normalized.
    ''' </summary>
    Public Shared Sub ApplyAngleAndLengthCalculations(Nodes As List(Of garleDorPoint))
        If Nodes.Count < 2 Then Return
        For i As Int32 = 0 To Nodes.Count - 2
            Dim StartNode = Nodes(i)
            Dim EndNode = Nodes(i + 1)
            With StartNode
                .Length = DistanceBetween(StartNode.X, StartNode.Y, EndNode.X, EndNode.Y)
                .Angle = Angle(StartNode, EndNode)
                EndNode.Angle = .Angle
                EndNode.Length = .Length
            End With
        Next

        NormLength(Nodes)
    End Sub
    ''' <summary>
    ''' Divides each length by the sum of all lengths, so the lengths add up to 1. The sum includes
    ''' the last point's copied length, so in the two-point example each length becomes 5/10 = 0.5.
    ''' </summary>
    Public Shared Sub NormLength(Nodes As List(Of garleDorPoint))
        Dim sumAllLength As Single = Nodes.Sum(Function(f) f.Length)
        For Each myNode In Nodes
            myNode.Length = myNode.Length / sumAllLength

        Next
    End Sub
    ''' <summary>
    ''' Euclidean distance in Single precision. For example, (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Shared Function DistanceBetween(X1 As Single, Y1 As Single, X2 As Single, Y2 As Single) As Single
        Return Math.Sqrt((Math.Pow(Math.Abs(X2 - X1), 2)) + (Math.Pow(Math.Abs(Y2 - Y1), 2)))
    End Function
    ''' <summary>
    ''' Direction from s to e in degrees via Atan2, within -180 to 180. For example, (0,0) to (1,1)
    ''' gives 45 and (0,0) to (-1,0) gives 180. No return type is declared, so the value comes back
    ''' as Object.
    ''' </summary>
    Public Shared Function Angle(s As garleDorPoint, e As garleDorPoint)
        Return Math.Atan2((e.Y - s.Y), (e.X - s.X)) * (180 / Math.PI)

    End Function
    ''' <summary>
    ''' Same conversion as the factor in Angle: pi radians give 180.
    ''' </summary>
    Private Shared Function Rad2Deg(ByVal radians As Double) As Double
        Return radians / (2 * Math.PI) * 360
    End Function
#End Region
#Region "Utility Methods"
    ''' <summary>
    ''' Shortcut that uses PointIndex 0.
    ''' </summary>
    Public Shared Function Get_Point(sp As List(Of garleDorPoint), t As EnumCriticalPointType) As garleDorPoint

        Return Get_Point(New SimplifyTaskArgument(sp, t, 0))
    End Function
    ''' <summary>
    ''' Letter cases count back from the end: A is the last point, B the second to last, and so on
    ''' through D. Custom_Point_Index counts back PointIndex places, so on a 5-point list index 2
    ''' returns element 5-1-2=2. A list too short for the case returns Nothing, and an unlisted enum
    ''' value throws.
    ''' </summary>
    Public Shared Function Get_Point(e As SimplifyTaskArgument) As garleDorPoint
        Select Case e.CriticalPointType
            Case EnumCriticalPointType.Last_A_Point
                If e.Points.Count > 0 Then
                    Return e.Points(e.Points.Count - 1)
                End If
            Case EnumCriticalPointType.Last_B_Point
                If e.Points.Count > 1 Then
                    Return e.Points(e.Points.Count - 2)
                End If
            Case EnumCriticalPointType.Last_C_Point
                If e.Points.Count > 2 Then
                    Return e.Points(e.Points.Count - 3)
                End If
            Case EnumCriticalPointType.Last_D_Point
                If e.Points.Count > 3 Then
                    Return e.Points(e.Points.Count - 4)
                End If
            Case EnumCriticalPointType.Last_Swing_Up
                If e.Points.Count > 0 Then Return e.Points.Where(Function(p) p.IsPositiveAngle).LastOrDefault
            Case EnumCriticalPointType.Last_Swing_Down
                If e.Points.Count > 0 Then Return e.Points.Where(Function(p) p.IsNegativeAngle).LastOrDefault
            Case EnumCriticalPointType.Second_From_Last_Swing_Up
                If e.Points.Count > 0 Then
                    Dim first = e.Points.Where(Function(p) p.IsPositiveAngle).LastOrDefault
                    If first Is Nothing Then Return first
                    ' Excludes the last match by reference, so the result is the previous point
                    ' with the same angle sign, or Nothing.
                    Return e.Points.Where(Function(p) Not p Is first AndAlso p.IsPositiveAngle).LastOrDefault
                End If
            Case EnumCriticalPointType.Second_From_Last_Swing_Down
                If e.Points.Count > 0 Then
                    Dim first = e.Points.Where(Function(p) p.IsNegativeAngle).LastOrDefault
                    If first Is Nothing Then Return first
                    Return e.Points.Where(Function(p) Not p Is first AndAlso p.IsNegativeAngle).LastOrDefault
                End If
            Case EnumCriticalPointType.Custom_Point_Index
                If e.Points.Count > e.PointIndex Then
                    Return e.Points(e.Points.Count - 1 - e.PointIndex)
                End If
            Case Else
                Throw New Exception("EnumCriticalPointType T Not Supported")
        End Select
        Return Nothing
    End Function

#End Region

#Region "Angle solution choose point"

    ''' <summary>
    ''' Above and Below compare Y strictly against the reference point, so a point at equal Y never
    ''' matches those cases.
    ''' </summary>
    Public Enum SelectionSolutions
        Last_Similar_Angle
        Last_Similar_Angle_Below
        Last_Similar_Angle_Above
        Last_Non_Similar_Angle
        Last_Non_Similar_Angle_Below
        Last_Non_Similar_Angle_Above
        Last_Down_Swing_Below
        Last_Up_Swing_Below
        Last_Down_Swing_Above
        Last_Up_Swing_Above
    End Enum

#End Region

    ''' <summary>
    ''' Last_D_Point is set to 4, so the value 3 is skipped and the next members take 5 through 8.
    ''' Custom_Point_Index is 99.
    ''' </summary>
    Public Enum EnumCriticalPointType
        Last_A_Point
        Last_B_Point
        Last_C_Point
        Last_D_Point = 4
        Last_Swing_Up
        Second_From_Last_Swing_Up
        Last_Swing_Down
        Second_From_Last_Swing_Down
        Custom_Point_Index = 99
    End Enum



End Class



End Namespace
