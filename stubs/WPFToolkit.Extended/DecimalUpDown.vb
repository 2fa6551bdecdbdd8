' Stand-in for the Extended WPF Toolkit's DecimalUpDown (not served): a Decimal? kept between
' Minimum and Maximum, stepped by Increment (1 unless set).
Imports Xceed.Wpf.Toolkit.Primitives

Public Class DecimalUpDown
    Inherits UpDownBase(Of Decimal?)

    Private _minimum As Decimal?
    Private _maximum As Decimal?

    ''' <summary>
    ''' Minimum, Maximum and Increment are plain properties in this stub, not dependency properties
    ''' as in the toolkit, so XAML bindings cannot target them.
    ''' </summary>
    Public Property Increment As Decimal? = 1D

    Public Property Minimum As Decimal?
        Get
            Return _minimum
        End Get
        Set(value As Decimal?)
            _minimum = value
            CoerceValue(ValueProperty)
        End Set
    End Property

    Public Property Maximum As Decimal?
        Get
            Return _maximum
        End Get
        Set(value As Decimal?)
            _maximum = value
            CoerceValue(ValueProperty)
        End Set
    End Property

    Protected Overrides Sub OnIncrement()
        Value = If(Value, 0D) + If(Increment, 1D)
    End Sub

    Protected Overrides Sub OnDecrement()
        Value = If(Value, 0D) - If(Increment, 1D)
    End Sub

    Protected Overrides Function CoerceToRange(value As Decimal?) As Decimal?
        If Not value.HasValue Then Return value
        If _minimum.HasValue AndAlso value.Value < _minimum.Value Then Return _minimum
        If _maximum.HasValue AndAlso value.Value > _maximum.Value Then Return _maximum
        Return value
    End Function

    Protected Overrides Function ConvertTextToValue(text As String) As Decimal?
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Return Decimal.Parse(text, Globalization.CultureInfo.CurrentCulture)
    End Function

    Protected Overrides Function ConvertValueToText(value As Decimal?) As String
        Return If(value.HasValue, value.Value.ToString(Globalization.CultureInfo.CurrentCulture), "")
    End Function
End Class
