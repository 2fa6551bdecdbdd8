' Turns price history into trade signals: each bar becomes a point priced by Point_Type, and the
' points are simplified with Tolerance into critical points. Each critical point is then tested by
' the enabled checks for direction, angle, relative length and relative level. Each check sees
' only the critical points up to and including the one being tested, and every point that passes
' yields one signal of type Signals at its price and date. The untyped GetData first pulls
' connection and base settings from its argument, then runs the typed GetData on this instance.
' GetDataFormDisplayRules links each point-type selector to the custom index fields it governs.
Imports System.ComponentModel.DataAnnotations

<Serializable>
Public NotInheritable Class CriticalPointsAndVectorSolutionsInput_General
    Inherits CriticalPointsAndVectorSolutionsInput_BaseClass


    ''' <summary>
    ''' Every item emitted by GetData carries this one signal type, whichever checks made the point
    ''' pass.
    ''' </summary>
    <Display(Description:="Specifies what signal to emit when the criteria is 'TRUE'.")>
    Public Property Signals As Addin.SignalOutputItem.EnumSignalType = Addin.SignalOutputItem.EnumSignalType.Trade_Open_Long


    <Attributes.FormSeparatorAttribute("Point Source Details")>
    <Display(Description:="Specifies the price to observe when calculating various candlestick data points.")>
    Public Property Point_Type As Data.HistoricalDataPoint.EnumPricePointType = Data.HistoricalDataPoint.EnumPricePointType.Close_Price
    ''' <summary>
    ''' Passed unchanged to Simplify together with the converted bars, so it alone sets how many
    ''' critical points the checks get to see.
    ''' </summary>
    <Display(Description:="Specifies the accuracy of candlestick calculation of critical points. Higher numbers yield a coarse set of data points, while lower number yield a refined data set.")>
    Public Property Tolerance As Decimal = 0.05D


    <garleDor.Attributes.FormSeparatorAttribute("Direction")>
    Public Property Use_Direction As Boolean
    ''' <summary>
    ''' Positive requires the base point to be above the compared point and Negative requires it to
    ''' be below; any other value leaves the direction check False.
    ''' </summary>
    Public Property Targeted_Direction As Enums.EnumDirection_2_Choices
    <garleDor.Attributes.FormDisplayTrigger>
    Public Property Direction_Point_Type As Simplifynet.SimplifyUtility.EnumCriticalPointType = Simplifynet.SimplifyUtility.EnumCriticalPointType.Last_B_Point
    ''' <summary>
    ''' Read only when Direction_Point_Type is Custom_Point_Index. Index 1 then picks the base point
    ''' and index 2 picks the point it is compared against.
    ''' </summary>
    <Display(Name:="Custom_Point_Index 1", Description:="Specifies an index point of a custom line segment. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Direction_Custom_Point_Index_1 As Integer
    <Display(Name:="Custom_Point_Index 2", Description:="Specifies an index point of a custom line segment. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Direction_Custom_Point_Index_2 As Integer


    <garleDor.Attributes.FormSeparatorAttribute("Relative Level")>
    Public Property Use_Relative_Level As Boolean
    <garleDor.Attributes.FormDisplayTrigger>
    Public Property Point_1 As Simplifynet.SimplifyUtility.EnumCriticalPointType = Simplifynet.SimplifyUtility.EnumCriticalPointType.Last_Swing_Up
    ''' <summary>
    ''' Unlike the direction indexes, both relative level indexes are passed to Get_Point whatever
    ''' point type is selected.
    ''' </summary>
    <Display(Name:="Custom_Point_Index 1", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Relative_Level_Custom_Point_Index_1 As Integer
    <garleDor.Attributes.FormDisplayTrigger>
    Public Property Point_2 As Simplifynet.SimplifyUtility.EnumCriticalPointType = Simplifynet.SimplifyUtility.EnumCriticalPointType.Second_From_Last_Swing_Up
    <Display(Name:="Custom_Point_Index 2", Description:="Specifies a point. 0 represents the last point, while 5 would represent 5 points from the current point. If the index ( i.e. 17 ) doesn't exist the solutions is false.")>
    Public Property Relative_Level_Custom_Point_Index_2 As Integer
    ''' <summary>
    ''' Handed to IsABoveOrBelow with Point_2's price first and Point_1's price second.
    ''' </summary>
    Public Property Point_1_Relative_to_Point_2 As DataHelper.EnumLevelAboveBelowType


    ''' <summary>
    ''' The angle and length settings are hidden from the form, yet CheckAngle and
    ''' CheckRelativeLength still run whenever their Use flag is True.
    ''' </summary>
    <garleDor.Attributes.FormSeparatorAttribute("Angles")>
    <garleDor.Attributes.HideFormMember>
    Public Property Use_Angles As Boolean
    <garleDor.Attributes.HideFormMember>
    Public Property Angle_Point_Type As Simplifynet.SimplifyUtility.EnumCriticalPointType = Simplifynet.SimplifyUtility.EnumCriticalPointType.Last_B_Point
    ''' <summary>
    ''' The defaults give a band from -45 to 45, and InRange receives the upper bound first.
    ''' </summary>
    <garleDor.Attributes.HideFormMember>
    Public Property Angle_Upper_Range As Decimal = 45D
    <garleDor.Attributes.HideFormMember>
    Public Property Angle_Lower_Range As Decimal = -45D


    <garleDor.Attributes.FormSeparatorAttribute("Relative Length")>
    <garleDor.Attributes.HideFormMember>
    Public Property Use_Relative_Length As Boolean
    <garleDor.Attributes.FormDisplayTrigger>
    <garleDor.Attributes.HideFormMember>
    Public Property Target_Length_Style As Enums.EnumMathAverageType

    <garleDor.Attributes.HideFormMember>
    Public Property Target_Length_Point_Type As Simplifynet.SimplifyUtility.EnumCriticalPointType
    ''' <summary>
    ''' These multiply the average segment length, so the defaults accept lengths from half to one
    ''' and a half times the average.
    ''' </summary>
    <garleDor.Attributes.HideFormMember>
    Public Property Length_Upper_Range_Mulitple As Decimal = 1.5D
    <garleDor.Attributes.HideFormMember>
    Public Property Length_Lower_Range_Mulitple As Decimal = 0.5D


    ''' <summary>
    ''' Each selector case lists the custom index fields that depend on it and hands them, with the
    ''' selector's current value, to HandleCustomPoint. Any other property name returns an empty
    ''' rule.
    ''' </summary>
    Public Overrides Function GetDataFormDisplayRules(PropertyName As String) As Rules.DataFormDisplayRule
        Dim displayRule As New Rules.DataFormDisplayRule
        Dim fields As New List(Of String)

        Select Case PropertyName
            Case "Direction_Point_Type"
                fields.AddRange({"Direction_Custom_Point_Index_1", "Direction_Custom_Point_Index_2"})
                HandleCustomPoint(displayRule, fields, Direction_Point_Type)

            Case "Point_2"
                fields.AddRange({"Relative_Level_Custom_Point_Index_2"})
                HandleCustomPoint(displayRule, fields, Point_2)

            Case "Point_1"
                fields.AddRange({"Relative_Level_Custom_Point_Index_1"})
                HandleCustomPoint(displayRule, fields, Point_1)
        End Select

        Return displayRule
    End Function

    ''' <summary>
    ''' Connection state and base-class values come from e, while this instance's own settings are
    ''' kept; the typed overload then evaluates Me.
    ''' </summary>
    Public Overloads Overrides Function GetData(e As CriticalPointsAndVectorSolutionsInput) As Addin.SignalOutput
        Me.ConnectFrom(e)
        MyBase.CopyFrom(e)

        Return GetData(Me)
    End Function

    Public Overloads Function GetData(e As CriticalPointsAndVectorSolutionsInput_General) As Addin.SignalOutput
        Dim inp = e
        Dim r As New Addin.SignalOutput


        ' On a failed validation the input's errors are copied over. If that leaves no error,
        ' "Check input" is added so the caller still gets a reason, and no signals are produced.
        If inp.IsValid = False Then
            r.Errors.Clear()
            r.Errors.Add(inp.Errors)

            If r.Errors.HasErrors = False Then
                r.Errors.Add("Check input")
            End If

            Return r
        End If


        ' Fewer than two bars, including none, produces "Data not ready!" and an empty signal
        ' list.
        Dim points = e.garleDor.Data.OHLC(e)
        If points.Data.Count > 1 Then
            ' Each bar becomes a point at the price picked by Point_Type, and the whole list is
            ' simplified into critical points.
            Dim critPoints = Simplifynet.SimplifyUtility.Simplify(New SimplifyArgument(points.Data.Select(Function(p) New garleDorPoint(p, e.Point_Type)).ToList, inp.Tolerance))


            ' Each pass hands the checks only the first index+1 critical points, with the current
            ' point last. At index 2, for example, the checks see three points and cannot look
            ' ahead.
            For index = 0 To critPoints.Count - 1
                Dim CurrentPoint = critPoints(index)

                If MeetsCriteria(e, index, critPoints.Take(index + 1).ToList, CurrentPoint) = True Then
                    r.Data.Add(New Addin.SignalOutputItem(CurrentPoint.Y, CurrentPoint.Date, inp.Signals))
                End If
            Next
        Else
            r.Errors.Add("Data not ready!")
        End If

        Return r
    End Function

    Private Function MeetsCriteria(input As CriticalPointsAndVectorSolutionsInput_General, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint) As Boolean
        ' With every Use flag off nothing can pass, so GetData emits no signals at all.
        If (input.Use_Direction Or input.Use_Angles Or input.Use_Relative_Length Or input.Use_Relative_Level) = False Then
            Return False
        End If

        ' r starts True, and each later check runs only while r is still True. The order is
        ' direction, angle, length and then level, and the first failing check skips the rest.
        Dim r As Boolean = True
        If input.Use_Direction Then
            If r = True Then r = CheckDirection(input, index, points, currentPoint)
        End If

        If input.Use_Angles Then
            If r = True Then r = CheckAngle(input, index, points, currentPoint)
        End If

        If input.Use_Relative_Length Then
            If r = True Then r = CheckRelativeLength(input, index, points, currentPoint)
        End If

        If input.Use_Relative_Level Then
            If r = True Then r = CheckRelativeLevel(input, index, points, currentPoint)
        End If

        Return r
    End Function

    ''' <summary>
    ''' Gives a direction signal for each point without using Signals. The first point gets
    ''' Open_Long for a positive angle and Close_Short for a negative one. Each later point is
    ''' compared with the last point whose angle differs: a lower opposing point gives Open_Long and
    ''' a higher one gives Close_Short. A missing opposing point or an equal price gives nothing.
    ''' </summary>
    Private Sub AddDirectionSignals(output As Addin.SignalOutput, input As CriticalPointsAndVectorSolutionsInput_General, points As List(Of garleDorPoint))
        For index = 0 To points.Count - 1
            Dim CurrentPoint = points(index)

            If index = 0 Then
                If CurrentPoint.IsPositiveAngle = True Then
                    output.Data.Add(New Addin.SignalOutputItem(CurrentPoint.Y, CurrentPoint.Date, Addin.SignalOutputItem.EnumSignalType.Trade_Open_Long))
                ElseIf CurrentPoint.IsNegativeAngle = True Then
                    output.Data.Add(New Addin.SignalOutputItem(CurrentPoint.Y, CurrentPoint.Date, Addin.SignalOutputItem.EnumSignalType.Trade_Close_Short))
                End If

            Else
                Dim opposingPoint = Simplifynet.SimplifyUtility.GetPointBySelection(points, CurrentPoint, Simplifynet.SimplifyUtility.SelectionSolutions.Last_Non_Similar_Angle)
                If opposingPoint Is Nothing = False Then

                    If opposingPoint.Y < CurrentPoint.Y Then
                        output.Data.Add(New Addin.SignalOutputItem(CurrentPoint.Y, CurrentPoint.Date, Addin.SignalOutputItem.EnumSignalType.Trade_Open_Long))

                    ElseIf opposingPoint.Y > CurrentPoint.Y Then
                        output.Data.Add(New Addin.SignalOutputItem(CurrentPoint.Y, CurrentPoint.Date, Addin.SignalOutputItem.EnumSignalType.Trade_Close_Short))
                    End If
                End If


            End If
        Next
    End Sub

    Private Function CheckDirection(input As CriticalPointsAndVectorSolutionsInput_General, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint) As Boolean
        Dim base_point As garleDorPoint
        Dim relative_to_point As garleDorPoint


        ' In custom mode both ends of the comparison come from the custom indexes. In any other
        ' mode the current point is compared with the point of the selected type at index 0.
        If input.Direction_Point_Type = Simplifynet.SimplifyUtility.EnumCriticalPointType.Custom_Point_Index Then
            base_point = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, input.Direction_Point_Type, input.Direction_Custom_Point_Index_1))
            relative_to_point = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, input.Direction_Point_Type, input.Direction_Custom_Point_Index_2))
        Else
            base_point = currentPoint
            relative_to_point = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, input.Direction_Point_Type, 0))
        End If

        ' If either point cannot be found, for example because a custom index is past the
        ' available points, the check fails.
        If (base_point Is Nothing Or relative_to_point Is Nothing) = True Then
            Return False
        End If

        Dim result As Boolean
        ' With a base price of 105 and a compared price of 100, Positive gives True and Negative
        ' gives False. Equal prices fail both directions.
        Select Case input.Targeted_Direction
            Case Enums.EnumDirection_2_Choices.Positive
                result = base_point.Y > relative_to_point.Y

            Case Enums.EnumDirection_2_Choices.Negative
                result = base_point.Y < relative_to_point.Y
        End Select

        Return result
    End Function

    Private Function CheckAngle(input As CriticalPointsAndVectorSolutionsInput_General, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint) As Boolean
        Dim base_point As garleDorPoint
        ' Uses the overload without an index, and it tests the angle of the located point rather
        ' than that of the current point.
        base_point = Simplifynet.SimplifyUtility.Get_Point(points, input.Angle_Point_Type)
        If base_point Is Nothing = True Then
            Return False
        End If

        ' With the default bounds, a located point at an angle of 30 is passed as 30, 45, -45.
        Return DataHelper.InRange(base_point.Angle, CDbl(input.Angle_Upper_Range), CDbl(input.Angle_Lower_Range))

    End Function

    Private Function CheckRelativeLength(input As CriticalPointsAndVectorSolutionsInput_General, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint) As Boolean
        Dim base_point As garleDorPoint

        ' Finds the segment to measure as the point of Target_Length_Point_Type at index 0 within
        ' the visible critical points.
        base_point = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, input.Target_Length_Point_Type, 0))

        If base_point Is Nothing = True Then
            Return False
        End If

        ' The reference length is the Target_Length_Style average of Length over all visible
        ' points, including the current one. If that average is 10, the default multiples give
        ' bounds of 15 and 5, and a base length of 12 falls between them.
        Dim standard_length = CDec(DataHelper.CalcAverage(points.Select(Function(v) CDbl(v.Length)).ToList, input.Target_Length_Style))

        Return DataHelper.InRange(CDbl(base_point.Length), CDbl(input.Length_Upper_Range_Mulitple * standard_length), CDbl(input.Length_Lower_Range_Mulitple * standard_length))
    End Function

    ''' <summary>
    ''' Feeds the relative level settings into CompareLevels, which is shared so that other checks
    ''' can compare two located points the same way.
    ''' </summary>
    Private Shared Function CheckRelativeLevel(input As CriticalPointsAndVectorSolutionsInput_General, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint) As Boolean
        Return CompareLevels(input.Point_1, input.Point_2, input.Point_1_Relative_to_Point_2, index, points, currentPoint, input.Relative_Level_Custom_Point_Index_1, input.Relative_Level_Custom_Point_Index_2)
    End Function
    Private Shared Function CompareLevels(firstType As Simplifynet.SimplifyUtility.EnumCriticalPointType, secondType As Simplifynet.SimplifyUtility.EnumCriticalPointType, levelType As DataHelper.EnumLevelAboveBelowType, index As Integer, points As List(Of garleDorPoint), currentPoint As garleDorPoint, firstIndex As Integer, secondIndex As Integer) As Boolean
        ' Each point is found with its own type and index, and a missing point on either side
        ' makes the comparison False.
        Dim A_Point As garleDorPoint = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, firstType, firstIndex))
        If A_Point Is Nothing = True Then
            Return False
        End If

        Dim B_Point As garleDorPoint = Simplifynet.SimplifyUtility.Get_Point(New SimplifyTaskArgument(points, secondType, secondIndex))
        If B_Point Is Nothing = True Then
            Return False
        End If

        ' The second point's price is passed before the first's, so levelType describes how the
        ' two prices relate in that argument order.
        Return DataHelper.IsABoveOrBelow(levelType, CDec(B_Point.Y), CDec(A_Point.Y))
    End Function

    Enum EnumTarget_Angle_Style
        Simple_Positive_Negative
        Use_Angle_Ranges
    End Enum


    ''' <summary>
    ''' The subtitle is generated by GetAutoInputTitle rather than stored.
    ''' </summary>
    Public Overrides ReadOnly Property SubTitle As String
        Get
            Return Me.GetAutoInputTitle
        End Get
    End Property

    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
