' Holds two end-of-day profit limits whose setters normalize the sign, so the upper limit is
' stored as non-negative and the lower limit as non-positive.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Tools
Imports garleDor.CustomAttributes
Imports garleDor.Abstracts
Imports System.Windows.Threading

Namespace Abstracts
<Serializable()>
<Bindable(True)> _
Public Class RobotConfigurationBase
    Inherits RobotConfigurationSuperBase


    Private _StopTradingWhenProfitAbove As Decimal = 0
    ''' <summary>
    ''' Order 198 places this field just before the loss limit, which uses 199, within the EOD
    ''' group.
    ''' </summary>
    <Display(GroupName:="EOD", Name:="Stop trading with profit above", Description:="Indicates that trading will stop at this level and below once profit goals are reached. Zero means no limit.", Order:=198, AutoGenerateField:=True)>
    Public Property StopTradingWhenProfitAbove As Decimal
        Get
            Return _StopTradingWhenProfitAbove
        End Get
        Set(ByVal value As Decimal)
            ' Any nonzero input is stored as its magnitude, so both 250 and -250 become 250; zero
            ' stays zero.
            If value <> 0 Then
                value = Math.Abs(value)
            End If
            _StopTradingWhenProfitAbove = value
        End Set
    End Property


    Private _StopTradingWhenProfitBelow As Decimal = 0
    <Display(GroupName:="EOD", Name:="Stop trading with loss below", Description:="Indicates that trading will stop at this level and below once profit goals are reached. Zero means no limit.", Order:=199, AutoGenerateField:=True)>
    Public Property StopTradingWhenProfitBelow As Decimal
        Get
            Return _StopTradingWhenProfitBelow
        End Get
        Set(ByVal value As Decimal)
            ' The sign is forced negative: 250 and -250 are both stored as -250, while zero passes
            ' through untouched.
            If value <> 0 Then
                value = Math.Abs(value) * -1
            End If
            _StopTradingWhenProfitBelow = value
        End Set
    End Property

End Class
End Namespace
