' Holds the settings read by CandleStickSelector.GetData: a look-back count, and lower and upper
' bounds on whole-candle size and body size. GetData calls IsValid before it uses any of them, and
' SubTitle summarises the four bounds next to the symbol.
Imports garleDor.Addin
Imports garleDor.Enums
Imports garleDor.Abstracts
Imports garleDor.DataHelper
Imports garleDor.Adapters

<Serializable()> _
Public NotInheritable Class CandleStickSelectorInput
    Inherits LocalSignalInputBase

    ''' <summary>
    ''' All four bounds start at zero, which the property descriptions give as no limit;
    ''' Look_Back_Bars keeps its field default of zero.
    ''' </summary>
    Public Sub New()
        Minimum_Candle_Size = 0
        Maximum_Candle_Size = 0
        Minimum_Body_Size = 0
        Maximum_Body_Size = 0
    End Sub

    ''' <summary>
    ''' Number of candles back to locate high or low.
    ''' Value is set to absolute number.
    ''' </summary>
    <System.ComponentModel.DataAnnotations.Display(Description:="Number of candles back to use when determining the selected candle. Zero denotes no look back.")>
    Public Property Look_Back_Bars As Int32
        Set(value As Int32)
            ' Stores the absolute value, so -3 becomes 3 and the loop in GetData never starts at a
            ' negative index; IsValid does not check this property. Math.Abs throws
            ' OverflowException for Int32.MinValue, which has no positive counterpart.
            _Look_Back_Bars = Math.Abs(value)
        End Set
        Get
            Return _Look_Back_Bars
        End Get
    End Property
    Dim _Look_Back_Bars As Int32

    <Attributes.FormSeparatorAttribute("Range")>
    <System.ComponentModel.DataAnnotations.Display(Description:="Minimum size of candle in money units. Zero denotes no minimum. Decimals are allowed.")>
    Public Property Minimum_Candle_Size As Double
        Set(value As Double)
            _Minimum_Candle_Size = value
        End Set
        Get
            Return _Minimum_Candle_Size
        End Get
    End Property
    Dim _Minimum_Candle_Size As Double

    <System.ComponentModel.DataAnnotations.Display(Description:="Maximum size of candle in money units. Zero denotes no maximum. Decimals are allowed.")>
    Public Property Maximum_Candle_Size As Double
        Set(value As Double)
            _Maximum_Candle_Size = value
        End Set
        Get
            Return _Maximum_Candle_Size
        End Get
    End Property
    Dim _Maximum_Candle_Size As Double

    <System.ComponentModel.DataAnnotations.Display(Description:="Minimum size of body in money units. Zero denotes no minimum. Decimals are allowed.")>
    <Attributes.FormSeparatorAttribute("Size")>
    Public Property Minimum_Body_Size As Double
        Set(value As Double)
            _Minimum_Body_Size = value
        End Set
        Get
            Return _Minimum_Body_Size
        End Get
    End Property
    Dim _Minimum_Body_Size As Double

    <System.ComponentModel.DataAnnotations.Display(Description:="Maximum size of body in money units. Zero denotes no maximum. Decimals are allowed.")>
    Public Property Maximum_Body_Size As Double
        Set(value As Double)
            _Maximum_Body_Size = value
        End Set
        Get
            Return _Maximum_Body_Size
        End Get
    End Property
    Dim _Maximum_Body_Size As Double

    Public Overrides ReadOnly Property SubTitle As String
        Get
            ' With symbol ES and bounds 1, 5, 0.5 and 2 this yields "ES CN(1),CX(5),BN(0.5),BX(2)
            ' )"; the numbers use the current culture's format, and Trim removes the leading space
            ' left when Symbol is empty.
            Return String.Format("{0} {1}", _
                                 Symbol, _
                                 String.Format("CN({0}),CX({1}),BN({2}),BX({3}) )", _
                                               Minimum_Candle_Size, _
                                               Maximum_Candle_Size, _
                                               Minimum_Body_Size, _
                                               Maximum_Body_Size)).Trim
        End Get
    End Property

    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first, so validating the same input again does not pile up old
        ' messages.
        Errors.Clear()
        ' Each bound is checked against -1 through TechnicalInputBase.AddMustBeGreaterThan, which
        ' records any message in Errors; the result is True only when Errors holds none after all
        ' four checks.
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Maximum Candle Size", Maximum_Candle_Size, -1)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Minimum Candle Size", Minimum_Candle_Size, -1)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Minimum Body Size", Minimum_Body_Size, -1)
        TechnicalInputBase.AddMustBeGreaterThan(Errors, "Maximum Body Size", Maximum_Body_Size, -1)
        Return Not Errors.HasErrors
    End Function

    ''' <summary>
    ''' Returns True for every combination of settings.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
