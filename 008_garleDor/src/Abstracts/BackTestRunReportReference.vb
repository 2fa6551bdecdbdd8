' Wraps a reference to a backtest report file, deriving a readable title from its file name or
' reading itself from a data row through ReadFrom.
Imports System.IO
Imports System.Xml.Serialization

Namespace Abstracts

<System.Serializable, System.ComponentModel.Bindable(True)>
Public NotInheritable Class BackTestRunReportReference
    Inherits BaseAbstract

    Friend File As System.IO.FileInfo
    Friend BacktestItemGUID As Object 'GUID

    Public Sub New(f As FileInfo)
        Me.File = f
        Me.Title = f.Name
        ' For example "12_My_Report.xml" gives " My Report", with the leading space left by the
        ' prefix underscore.
        If f.Name.Contains("_") AndAlso IsNumeric(f.Name.Split("_"c)(0)) Then
            Me.Title = f.Name.Substring(f.Name.Split("_"c)(0).Length).Split("."c)(0).Replace("_", " ")
        End If
        Me.Title = Me.Title.Split("."c)(0).Replace("_", " ")
    End Sub
    Public Sub New(r As DataRow)
        ReadFrom(r)
    End Sub
    Public Property Title As String

End Class
End Namespace
