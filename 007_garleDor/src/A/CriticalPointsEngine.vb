' Reduces a price series to its turning points and returns them as one plotted chain. GetData
' fetches the OHLC bars for the input. GetSimplifiedPoints turns each bar into a point using the
' chosen price type and hands the list, with the tolerance, to SimplifyUtility. Each surviving
' point becomes an output item whose X is read back as a tick count for its date. A
' Douglas-Peucker reduction over PointF lists is also provided: a public entry keeps the
' endpoints, a private routine splits recursively, and PerpendicularDistance measures each point.
Imports garleDor
Imports garleDor.Data
Imports garleDor.Addin
Imports garleDor.Simplifynet

Namespace Global.A


Class CriticalPointsEngine
    Public Shared Function GetSimplifiedPoints(h As HistoricalDataPointChain, Tolerance As Decimal, Point_Type As garleDor.Data.HistoricalDataPoint.EnumPricePointType) As List(Of garleDor.garleDorPoint)


        ' Builds one point per bar, in the order of h.Data, from the bar and Point_Type, then
        ' simplifies that list.
        Return SimplifyUtility.Simplify(h.Data.Select(Function(p) New garleDor.garleDorPoint(p, Point_Type)).ToList, Tolerance)

       
    End Function

    Public Shared Function GetData(e As garleDor.CriticalPointSharedInput) As TechnicalOutput
        Dim Output As New TechnicalOutput
        Dim Hdc As HistoricalDataPointChain = e.garleDor.Data.OHLC(e)

        
        If Hdc.IsDataReady Then


            Dim TheDataChain As New TechnicalDataChain("CriticalPoints")

            Dim iDPPoints = GetSimplifiedPoints(Hdc, e.Tolerance, e.Point_Type)

            ' A single surviving point cannot form a line, so the chain stays empty then, but it
            ' is still given its pen and added below.
            If iDPPoints.Count > 1 Then

                For Each item In iDPPoints
                    ' X holds the bar's date as ticks, so it is converted back to a Date, and Y
                    ' becomes the plotted value.
                    TheDataChain.Data.Add(New TechnicalOutputItem(CDec(item.Y), New Date(CLng(item.X))))
                Next
            End If

            TheDataChain.Pen = e.Period_Color
            Output.Data.Add(TheDataChain)

        Else
            Output.Errors.Add("Data not ready!")
        End If

        Return Output
    End Function


    Friend Shared Function DouglasPeuckerReduction(Points As List(Of System.Drawing.PointF), Tolerance As Double) As List(Of System.Drawing.PointF)





        ' With fewer than three points there is nothing between the ends to remove, so the same
        ' list is returned unchanged.
        If Points Is Nothing OrElse Points.Count < 3 Then Return Points

        Dim firstPoint = 0
        Dim lastPoint = Points.Count - 1
        Dim pointIndexsToKeep As New List(Of Integer)

        'Add the first and last index to the keepers
        pointIndexsToKeep.Add(firstPoint)
        pointIndexsToKeep.Add(lastPoint)

        'The first and the last point cannot be the same
        While lastPoint > firstPoint AndAlso Points(firstPoint).Equals(Points(lastPoint))
            lastPoint -= 1
        End While

        DouglasPeuckerReduction(Points, firstPoint, lastPoint, Tolerance, pointIndexsToKeep)

        Dim returnPoints As New List(Of System.Drawing.PointF)
        pointIndexsToKeep.Sort()
        For Each index As Integer In pointIndexsToKeep
            returnPoints.Add(Points(index))
        Next

        Return returnPoints
    End Function

    Private Shared Sub DouglasPeuckerReduction(Points As List(Of System.Drawing.PointF), firstPoint As Integer, lastPoint As Integer, tolerance As Double, ByRef pointIndexsToKeep As List(Of Integer))

        Dim maxDistance As Double = 0
        Dim indexFarthest As Integer = 0

        ' Scans from the first point up to the one before the last for the point farthest from the
        ' first-to-last line; the first point lies on that line at distance 0, so it is never
        ' chosen.
        For index As Integer = firstPoint To lastPoint - 1
            Dim distance As Double = PerpendicularDistance(Points(firstPoint), Points(lastPoint), Points(index))
            If distance > maxDistance Then
                maxDistance = distance
                indexFarthest = index
            End If
        Next

        ' Example: with (0,0),(1,1),(2,0) and tolerance 0.5, (1,1) is 1 from the base line, so
        ' index 1 is kept and both halves recurse without finding more; with tolerance 2 only the
        ' two ends remain.
        If maxDistance > tolerance AndAlso indexFarthest <> 0 Then
            'Add the largest point that exceeds the tolerance
            pointIndexsToKeep.Add(indexFarthest)

            DouglasPeuckerReduction(Points, firstPoint, indexFarthest, tolerance, pointIndexsToKeep)
            DouglasPeuckerReduction(Points, indexFarthest, lastPoint, tolerance, pointIndexsToKeep)
        End If
    End Sub

    ''' <summary>
    ''' The distance of a point from a line made from point1 and point2.
    ''' </summary>
    ''' <param name="Point1">Line Point 1</param>
    ''' <param name="Point2">Line Point 2</param>
    ''' <param name="Point">Point to check against line</param>
    ''' <returns>The distance to the line.</returns>
    Public Shared Function PerpendicularDistance(Point1 As System.Drawing.PointF, Point2 As System.Drawing.PointF, Point As System.Drawing.PointF) As Double
        ' Uses the shoelace formula for the triangle's area, and height = 2 × area / base.
        ' Example: (0,0),(2,0),(1,1) gives area 1, base 2 and distance 1.
        Dim area As Double = Math.Abs(0.5 * (Point1.X * Point2.Y + Point2.X * Point.Y + Point.X * Point1.Y - Point2.X * Point1.Y - Point.X * Point2.Y - Point1.X * Point.Y))
        Dim bottom As Double = Math.Sqrt(Math.Pow(Point1.X - Point2.X, 2) + Math.Pow(Point1.Y - Point2.Y, 2))

        Return area / bottom * 2
    End Function

End Class

End Namespace
