' Extension methods over sequences that count the source once and then read its elements by
' position. LongCountSafe supplies the bound for every positional method, and each loop runs from
' 0 to count minus one. If reading an element or running the caller's delegate throws, that
' element is skipped and the loop goes on. An empty source gives a bound of -1, so no loop body
' runs. Median is the exception: it sorts, indexes directly and throws on an empty source.
Imports garleDor
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Threading.Thread
Imports System.Web
Imports System.Xml.Serialization
Imports garleDor.Core

Imports garleDor.Extension

Namespace Global.A
    Module SafeEnumerableExtensions

        ''' <summary>
        ''' Sorts ascending and takes the middle value, averaging the two middle values when the
        ''' count is even. For {5, 1, 3, 2} the sorted order is 1, 2, 3, 5 and itemIndex is 4 \ 2 =
        ''' 2, giving (3 + 2) / 2 = 2.5. For {3, 1, 2} itemIndex is 1, giving 2.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function Median(ByVal source As IEnumerable(Of Double)) As Double
            If source.Count() = 0 Then Throw New InvalidOperationException("Cannot compute median for an empty set.")

            Dim sortedList = From number In source Order By number

            Dim itemIndex = sortedList.Count() \ 2

            If sortedList.Count() Mod 2 = 0 Then
                ' Even number of items. 
                Return (sortedList(itemIndex) + sortedList(itemIndex - 1)) / 2
            Else
                ' Odd number of items. 
                Return sortedList(itemIndex)
            End If
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function LongCountSafe(Of TSource)(source As IEnumerable(Of TSource)) As Integer
            Dim Count, Tries As Int32
' Counting is retried up to three times, so a source changed during counting is counted again,
' and a fourth exception from Count is passed on to the caller.
CountAgain:
            Try
                Count = source.Count()
            Catch When Tries < 3
                Tries += 1
                GoTo CountAgain
            End Try
            Return Count
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function Any(Of TSource)(source As IEnumerable(Of TSource)) As Boolean
            Return LongCountSafe(source) > 0
        End Function

        ''' <summary>
        ''' An element whose read or predicate throws counts as not matching, and the scan continues
        ''' at the next position.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function Any(Of TSource)(source As IEnumerable(Of TSource), predicate As Func(Of TSource, Boolean)) As Boolean
            Dim Count = LongCountSafe(source) - 1
            Dim Value As TSource
            For i As Int32 = 0 To Count
                Try
                    Value = source(i)
                    If predicate.Invoke(Value) Then Return True
                Catch
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' Elements that are Nothing are skipped before the predicate is called. The result is
        ''' Nothing, the type's default, when nothing matches or the source is empty.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function FirstOrDefault(Of TSource)(source As IEnumerable(Of TSource), predicate As Func(Of TSource, Boolean)) As TSource
            Dim Count = LongCountSafe(source) - 1
            Dim Value As TSource
            For i As Int32 = 0 To Count
                Try
                    Value = source(i)
                    If Value IsNot Nothing AndAlso predicate.Invoke(Value) = True Then Return Value
                Catch
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' ForEachForward and ForEach run the same first-to-last loop. An action that throws for
        ''' one element is ignored, and later elements are still processed.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Sub ForEachForward(Of TSource)(source As IEnumerable(Of TSource), Action As Action(Of TSource))
            Dim Count = LongCountSafe(source) - 1
            For index As Int32 = 0 To Count
                Try
                    Action.Invoke(source(index))
                Catch
                End Try
            Next
        End Sub


        <System.Runtime.CompilerServices.Extension()>
        Public Sub ForEach(Of TSource)(source As IEnumerable(Of TSource), Action As Action(Of TSource))
            Dim Count = LongCountSafe(source) - 1
            For index As Int32 = 0 To Count
                Try
                    Action.Invoke(source(index))
                Catch
                End Try
            Next
        End Sub
        ''' <summary>
        ''' Runs from count minus one down to 0, so the last element is handled first; with a count
        ''' of 3 the action sees positions 2, 1, 0.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Sub ForEachReverse(Of TSource)(source As IEnumerable(Of TSource), Action As Action(Of TSource))
            Dim Count = LongCountSafe(source) - 1
            For index As Int32 = Count To 0 Step -1
                Try
                    Action.Invoke(source(index))
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Returns a filled list rather than a deferred query, so the predicate runs once per
        ''' element during this call. Elements whose read or predicate throws are left out. Elements
        ''' that are Nothing still reach the predicate.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function Where(Of TSource)(source As IEnumerable(Of TSource), predicate As Func(Of TSource, Boolean)) As IEnumerable(Of TSource)
            Dim __New As New List(Of TSource)
            Dim Count = LongCountSafe(source) - 1
            Dim Value As TSource
            For i As Int32 = 0 To Count
                Try
                    Value = source(i)
                    If predicate.Invoke(Value) = True Then __New.Add(Value)
                Catch

                End Try
            Next
            Return __New
        End Function

        ''' <summary>
        ''' Drops elements that are Nothing and elements whose read throws, so the list can be
        ''' shorter than the count.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToList(Of TSource)(source As IEnumerable(Of TSource)) As List(Of TSource)
            Dim __New As New List(Of TSource)
            Dim Count = LongCountSafe(source) - 1
            Dim Value As TSource
            For i As Int32 = 0 To Count
                Try
                    Value = source(i)
                    If Value IsNot Nothing Then __New.Add(Value)
                Catch
                End Try
            Next
            Return __New
        End Function

    End Module


End Namespace
