' Describes add-ins that are entries in an embedded XML resource rather than separate classes, and
' runs each one by calling a static method of TicTacTec.TA.Library.Core, chosen by name through
' reflection. GetDynamicAddinListShared turns each XML entry into an AddinClassInfo cloned from a
' template, then filters it by add-in type and an optional IValidateAndModifyAddin hook.
' InitiateAddinInfo copies a chosen entry into this instance's AddinInfo, whose Tag names the
' method that GetIndicatorData invokes.
Imports System.ComponentModel.DataAnnotations
Imports garleDor.Addin
Imports garleDor.Interfaces

<Serializable()> Public Class GenericTechincalInput
    Inherits TechnicalInputBase
#Region "Add-in Propteries and Functions"
    ''' <summary>
    ''' Zero leaves data points unshifted, and the sign picks the direction of the shift.
    ''' </summary>
    Private _Offset As Decimal = 0
    <Display(Name:="Shift", Description:="Specifies the number of periods to offset data points. To shift data points forward in time use a positive value. To shift them backward use a negative value.")> Public Overridable Property Offset As Decimal
        Get
            Return _Offset
        End Get
        Set(value As Decimal)
            _Offset = value
        End Set
    End Property
#End Region
End Class

<Serializable()> Public Class GenericTechnicalLoader
    Inherits TechnicalBase
    Implements IGenerateMulitpleAddins, IValidateAndModifyAddin
    ''' <summary>
    ''' Suffix of the embedded resource name that GetDynamicAddinList reads. It is empty here, so
    ''' the base loader lists no add-ins unless a subclass sets it.
    ''' </summary>
    Protected AddinBaseName As String = ""
    Private _AddinInfo As AddinClassInfo
#Region "Add-in Info"
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New AddinClassInfo()
                With _AddinInfo
                    .Title = "GenericIndicator"
                    .Description = "Loads other addins"
                    .UniqueGUID = "FCA0F3B6-64A4-4AAD-885A-0B0CF7C63380"
                    .Tag = ""
                    .UpdateURLFolder = "http://www.addin-vendor.example/Install/AppFiles/"
                    .Version = "1.2.3.4"
                End With
            End If
            Return _AddinInfo
        End Get
    End Property
    ''' <summary>
    ''' Hook for subclasses that builds the argument array for the library method; the base returns
    ''' Nothing.
    ''' </summary>
    Friend Overridable Function GetParameterArray(e As GenericTechincalInput) As Object
        Return Nothing
    End Function
    Protected Function GetIndicatorData(e As GenericTechincalInput) As TicTacTec.TA.Library.Core.RetCode
        ' The add-in's Tag is used as the name of the library method.
        Return GetIndicatorData(e, _AddinInfo.Tag)
    End Function
    Protected Function GetIndicatorData(e As GenericTechincalInput, methodName As String) As TicTacTec.TA.Library.Core.RetCode

        ' The array is stored on e before the call because InvokeMember writes ByRef (output)
        ' arguments back into the same array, so after the call e.OutputData holds the library's
        ' results.
        e.OutputData = GetParameterArray(e)
        Dim RetCode As TicTacTec.TA.Library.Core.RetCode
        ' The Object returned by the library is converted to Integer and then to the RetCode enum.
        RetCode = CInt(GetType(TicTacTec.TA.Library.Core).InvokeMember(methodName,
             Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.InvokeMethod,
             Nothing, Nothing, e.OutputData))
        Return RetCode
    End Function

    Public Overridable Function ValidateAndModifyAddin(e As AddinClassInfo) As Boolean Implements IValidateAndModifyAddin.ValidateAndModifyAddin
        Return True
    End Function
    Public Overridable Function SetAddinType() As AddinClassInfo.EnumAddinType
        Return AddinClassInfo.EnumAddinType.Customer
    End Function
    Public Shared Function GetDynamicAddinListShared(AddinInfo As AddinClassInfo, AddinBaseName As String) As List(Of AddinClassInfo)
        Return GetDynamicAddinListShared(AddinInfo, AddinBaseName, AddinClassInfo.EnumAddinType.Customer, Nothing)
    End Function
    Public Shared Function GetDynamicAddinListShared(AddinInfo As AddinClassInfo, AddinBaseName As String, tFilter As AddinClassInfo.EnumAddinType) As List(Of AddinClassInfo)
        Return GetDynamicAddinListShared(AddinInfo, AddinBaseName, tFilter, Nothing)
    End Function
    Public Shared Function GetDynamicAddinListShared(AddinInfo As AddinClassInfo, AddinBaseName As String, tFilter As AddinClassInfo.EnumAddinType, v As IValidateAndModifyAddin) As List(Of AddinClassInfo)
        Dim tl As New List(Of AddinClassInfo)
        ' In this comparison VB treats Nothing as an empty string, so both a null and an empty
        ' base name give an empty list.
        If AddinBaseName <> Nothing Then
            ' The resource name is built from the base name: for example, a base name of
            ' Oscillators reads garleDor.GenericIndicator_Oscillators.XML from this assembly.
            Dim x As XElement = Tools.ToolSet.LoadXML($"garleDor.GenericIndicator_{AddinBaseName}.XML", Reflection.Assembly.GetExecutingAssembly).Element("Addins")
            Dim a As AddinClassInfo
            If AddinInfo Is Nothing Then
                AddinInfo = New AddinClassInfo
            End If
            Dim FilterResult As Boolean
            For Each xe As XElement In x.Elements
                a = New AddinClassInfo
                ' Each entry starts as a copy of the template, so fields the XML does not set keep
                ' whatever CopyFrom took from the template.
                a.CopyFrom(AddinInfo)
                With a
                    .Title = "[i] " & Tools.ToolSet.LoadAttribute(xe, "Title")
                    .Description = Tools.ToolSet.LoadAttribute(xe, "Description")
                    .UniqueGUID = Tools.ToolSet.LoadAttribute(xe, "UniqueGUID")
                    .Tag = Tools.ToolSet.LoadAttribute(xe, "Tag")
                    .ChartType = CInt(Tools.ToolSet.LoadAttribute(xe, "ChartType", CStr(AddinClassInfo.EnumChartType.Main_Price_Area)))
                    .ChartsMultipleSeries = CBool(Tools.ToolSet.LoadAttribute(xe, "ChartsMultipleSeries", CStr(False)))
                    ' A missing AddinType attribute defaults to tFilter, so such an entry always
                    ' passes the type check below.
                    .AddinType = CInt(Tools.ToolSet.LoadAttribute(xe, "AddinType", CStr(tFilter)))
                    If .AddinType = tFilter Then
                        If v Is Nothing Then
                            FilterResult = True
                        Else
                            ' The validator sees the entry before it is added; it may change the
                            ' entry as well as reject it by returning False.
                            FilterResult = v.ValidateAndModifyAddin(a)
                        End If
                        If FilterResult Then
                            tl.Add(a)
                        End If
                    End If
                End With
            Next
        End If
        Return tl
    End Function
    ''' <summary>
    ''' Lists the Customer entries of this loader's resource, using its own AddinInfo as the
    ''' template and no validator.
    ''' </summary>
    Public Overridable Function GetDynamicAddinList() As List(Of AddinClassInfo) Implements IGenerateMulitpleAddins.GetDynamicAddinList
        Return GetDynamicAddinListShared(AddinInfo, AddinBaseName, AddinClassInfo.EnumAddinType.Customer)
    End Function
    Public Overridable Sub InitiateAddinInfo(e As AddinClassInfo) Implements IGenerateMulitpleAddins.InitiateAddinInfo
        AddinInfo.CopyFrom(e)
    End Sub

#End Region


End Class
