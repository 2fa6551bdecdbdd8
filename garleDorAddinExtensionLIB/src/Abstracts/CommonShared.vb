Namespace Abstracts

    ''' <summary>
    ''' Comparisons the conditions, add-ins and order code share: value against operator,
    ''' text and identity equality, time units.
    ''' </summary>
    Public Module CommonShared

        ''' <summary>
        ''' The alias members share the value of a main member (Close is Last, MidPrice is
        ''' Midpoint), so a Select Case on the main member also catches them. ToString of a shared
        ''' value may give any of its names.
        ''' </summary>
        Public Enum EnumQuotePriceType
            Last
            Ask
            Bid
            Midpoint
            Midpoint_If_Last_is_Outside_Spread
            AvgPrice
            Last_Trade = Last
            LastTradePrice = Last
            LastPrice = Last
            Close = Last
            Ask_Price = Ask
            Bid_Price = Bid
            Company_Stock_Bid = Bid
            MidPrice = Midpoint
        End Enum

        ''' <summary>
        ''' None is the default value (0). CompareValues returns False for None, so an operator that
        ''' was never set never matches.
        ''' </summary>
        Public Enum EnumOperatorTypes
            None
            Equal
            Greater_Than
            Less_Than
            GreaterThan_Or_Equal_To
            LessThan_Or_Equal_To
            Not_Equal
            Between
            Outside
            GreaterEqualTolerance
            ''' <summary>
            ''' These aliases have the same values as the main members above them, so saved text
            ''' using either name reads back as the same operator.
            ''' </summary>
            EqualTo = Equal
            [Equals] = Equal
            equal_to = Equal
            Greater_Than_Value_1 = Greater_Than
            Over = Greater_Than
            Under = Less_Than
            Greater_Than_or_Equals = GreaterThan_Or_Equal_To
            GreaterThanOrEqualTo = GreaterThan_Or_Equal_To
            LessThanOrEqualTo = LessThan_Or_Equal_To
        End Enum

        ''' <summary>
        ''' The values differ from EnumOperatorTypes: Greater_Than is 0 here but 2 there. A value
        ''' cast from one enum to the other therefore changes its meaning.
        ''' </summary>
        Public Enum EnumOperatorTypes_One_Operator
            Greater_Than
            LessThan
            equals
            More_Than_Or_Equal_To
            MoreThan = Greater_Than
        End Enum

        Public Enum EnumBooleanOperatorTypes
            [And]
            [Or]
            [Not]
        End Enum

        Public Enum EnumOrderPriceType
            LimitPrice
            StopPrice
        End Enum

        Public Enum EnumOrderTimeSelector
            OrderPlaceTime
            OrderExecutedTime
        End Enum

        Public Enum EnumTimeUnits
            Minutes
            Hours
            Days
            Weeks
        End Enum

        ''' <summary>
        ''' Whether Value compares to Value_1 by the operator. Between and Outside use Value_1 and
        ''' Value_2 as the range (either order); GreaterEqualTolerance is Value at least Value_1
        ''' less the tolerance Value_2.
        ''' </summary>
        Public Function CompareValues(Value As Decimal, [Operator] As EnumOperatorTypes, Value_1 As Decimal, Optional Value_2 As Decimal = 0D) As Boolean
            ' Both overloads of this form must keep the same cases, and RequiresSecondValue must
            ' list exactly the cases that read Value_2.
            Select Case [Operator]
                Case EnumOperatorTypes.Equal : Return Value = Value_1
                Case EnumOperatorTypes.Greater_Than : Return Value > Value_1
                Case EnumOperatorTypes.Less_Than : Return Value < Value_1
                Case EnumOperatorTypes.GreaterThan_Or_Equal_To : Return Value >= Value_1
                Case EnumOperatorTypes.LessThan_Or_Equal_To : Return Value <= Value_1
                Case EnumOperatorTypes.Not_Equal : Return Value <> Value_1
                ' The range includes its ends and works in either order. With Value_1 10 and
                ' Value_2 5, Value 5 and Value 10 both hold and 11 does not.
                Case EnumOperatorTypes.Between : Return Value >= Math.Min(Value_1, Value_2) AndAlso Value <= Math.Max(Value_1, Value_2)
                ' Outside excludes the ends. For the range 5 to 10, Value 5 is not Outside, while
                ' 4.99 is.
                Case EnumOperatorTypes.Outside : Return Value < Math.Min(Value_1, Value_2) OrElse Value > Math.Max(Value_1, Value_2)
                ' The tolerance is taken as an absolute value, so its sign does not matter. With
                ' Value_1 100 and Value_2 -2, any Value of 98 or more holds.
                Case EnumOperatorTypes.GreaterEqualTolerance : Return Value >= Value_1 - Math.Abs(Value_2)
                ' None and any value not listed return False rather than throwing.
                Case Else : Return False
            End Select
        End Function

        ''' <summary>CompareValues for prices read as Double (the same rules).</summary>
        Public Function CompareValues(Value As Double, [Operator] As EnumOperatorTypes, Value_1 As Double, Optional Value_2 As Double = 0) As Boolean
            ' Equal and Not_Equal compare the doubles exactly, so a sum such as 0.1 + 0.2 is not
            ' Equal to 0.3.
            Select Case [Operator]
                Case EnumOperatorTypes.Equal : Return Value = Value_1
                Case EnumOperatorTypes.Greater_Than : Return Value > Value_1
                Case EnumOperatorTypes.Less_Than : Return Value < Value_1
                Case EnumOperatorTypes.GreaterThan_Or_Equal_To : Return Value >= Value_1
                Case EnumOperatorTypes.LessThan_Or_Equal_To : Return Value <= Value_1
                Case EnumOperatorTypes.Not_Equal : Return Value <> Value_1
                Case EnumOperatorTypes.Between : Return Value >= Math.Min(Value_1, Value_2) AndAlso Value <= Math.Max(Value_1, Value_2)
                Case EnumOperatorTypes.Outside : Return Value < Math.Min(Value_1, Value_2) OrElse Value > Math.Max(Value_1, Value_2)
                Case EnumOperatorTypes.GreaterEqualTolerance : Return Value >= Value_1 - Math.Abs(Value_2)
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' The one-operator form has no range and no second value. Any value outside the four
        ''' members returns False.
        ''' </summary>
        Public Function CompareValues(Value As Decimal, [Operator] As EnumOperatorTypes_One_Operator, Value_1 As Decimal) As Boolean
            Select Case [Operator]
                Case EnumOperatorTypes_One_Operator.Greater_Than : Return Value > Value_1
                Case EnumOperatorTypes_One_Operator.LessThan : Return Value < Value_1
                Case EnumOperatorTypes_One_Operator.equals : Return Value = Value_1
                Case EnumOperatorTypes_One_Operator.More_Than_Or_Equal_To : Return Value >= Value_1
                Case Else : Return False
            End Select
        End Function

        Public Function CompareValues(Value As Double, [Operator] As EnumOperatorTypes_One_Operator, Value_1 As Double) As Boolean
            Select Case [Operator]
                Case EnumOperatorTypes_One_Operator.Greater_Than : Return Value > Value_1
                Case EnumOperatorTypes_One_Operator.LessThan : Return Value < Value_1
                Case EnumOperatorTypes_One_Operator.equals : Return Value = Value_1
                Case EnumOperatorTypes_One_Operator.More_Than_Or_Equal_To : Return Value >= Value_1
                Case Else : Return False
            End Select
        End Function

        ''' <summary>Whether the operator compares against a range (needs Value_2).</summary>
        Public Function RequiresSecondValue([Operator] As EnumOperatorTypes) As Boolean
            ' When this is False, CompareValues ignores Value_2, and its default of 0 does no
            ' harm. Callers use it to decide whether Value_2 must be parsed.
            Return [Operator] = EnumOperatorTypes.Between OrElse [Operator] = EnumOperatorTypes.Outside OrElse [Operator] = EnumOperatorTypes.GreaterEqualTolerance
        End Function

        ''' <summary>
        ''' For example, 2 Days gives 2 × 60 × 24 = 2880 minutes. Minutes, and any value not listed,
        ''' are returned unchanged.
        ''' </summary>
        Public Function ToMinutes(Units As EnumTimeUnits, Value As Double) As Double
            Select Case Units
                Case EnumTimeUnits.Hours : Return Value * 60
                Case EnumTimeUnits.Days : Return Value * 60 * 24
                Case EnumTimeUnits.Weeks : Return Value * 60 * 24 * 7
                Case Else : Return Value
            End Select
        End Function

        ''' <summary>Text equality ignoring case; Nothing equals the empty string.</summary>
        Public Function StringEquals(A As String, B As String) As Boolean
            ' Nothing is treated as "", so Nothing equals "". The comparison is ordinal and
            ' ignores case, so "abc" equals "ABC" whatever the current culture.
            Return String.Equals(If(A, ""), If(B, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function IsSameDateTime(A As DateTime, B As DateTime) As Boolean
            ' DateTime equality compares ticks only, so two values with a different Kind but the
            ' same ticks count as equal.
            Return A = B
        End Function

        Public Function IsSameDateHourMinute(A As DateTime, B As DateTime) As Boolean
            ' Seconds and smaller parts are ignored, so 10:15:00 and 10:15:59 on the same day
            ' match.
            Return A.Date = B.Date AndAlso A.Hour = B.Hour AndAlso A.Minute = B.Minute
        End Function

        Public Function ItemGUIDEquals(A As BaseAbstract, GUID As String) As Boolean
            ' Because StringEquals treats Nothing as empty, a Nothing GUID matches an item whose
            ' ItemGUID is empty.
            Return A IsNot Nothing AndAlso StringEquals(A.ItemGUID, GUID)
        End Function

        Public Function ItemGUIDEquals(A As BaseAbstract, B As BaseAbstract) As Boolean
            ' Both items must exist. Two items whose GUIDs are both empty or Nothing count as
            ' equal.
            Return A IsNot Nothing AndAlso B IsNot Nothing AndAlso StringEquals(A.ItemGUID, B.ItemGUID)
        End Function

        Public Function RootOrderGUIDEquals(A As OrderBase, GUID As String) As Boolean
            ' A Nothing order gives False. A Nothing GUID matches an order whose RootOrderGUID is
            ' empty.
            Return A IsNot Nothing AndAlso StringEquals(A.RootOrderGUID, GUID)
        End Function

        ''' <summary>Whether e has a child element named Key.</summary>
        Public Function KeyExist(e As XElement, Key As String) As Boolean
            ' Element looks only at direct children, and the Key string names an element with no
            ' namespace.
            Return e IsNot Nothing AndAlso e.Element(Key) IsNot Nothing
        End Function

        ''' <summary>A new document with an XML declaration (1.0, utf-8).</summary>
        Public Function CreateNewXDocument() As XDocument
            ' The module passes this to SuperBaseAbstract, so both build the same document.
            Return SuperBaseAbstract.CreateNewXDocument
        End Function

    End Module

End Namespace
