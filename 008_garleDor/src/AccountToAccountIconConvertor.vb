' Turns a bound value into an icon for one-way WPF bindings by passing it to GetIcon16 on the
' providers of the shared master; converting back is not supported.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public NotInheritable Class AccountToAccountIconConvertor
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return A.MasterHolder.GetMaster.Applications.Providers.GetIcon16(value)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' UnsetValue tells the binding engine that no value was produced, so the binding source is
        ' left untouched.
        Return DependencyProperty.UnsetValue
    End Function

End Class
