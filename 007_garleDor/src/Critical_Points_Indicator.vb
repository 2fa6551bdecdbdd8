' Declares two chart transform add-ins and their input types, each of which only describes itself
' and forwards the work to a shared engine in namespace A. The input classes set a dark orange pen
' of width 1 in their constructors. The indicator classes build their AddinClassInfo on first read
' and reuse the cached object afterwards. GetData hands the typed input straight to the engine.
Imports garleDor.Data
Imports garleDor.Addin
Imports garleDorAddinExtensionLIB.General
Imports System.Windows.Media

Public NotInheritable Class Spread_Indicator_IndicatorInput
    Inherits Spread_IndicatorSharedInput

    Sub New()

        ' Sets the default pen for the plotted line when the input is constructed.
        Me.Period_Color = MyBase.GetPen(Colors.DarkOrange, 1)
    End Sub


    ''' <summary>
    ''' Overridden only to carry the attribute that hides the pen from chart configuration.
    ''' </summary>
    <Attributes.HidesAtChartConfigurationAttribute()>
           Public Overrides Property Period_Color As Pen

End Class

Public NotInheritable Class Spread_Indicator
    Inherits TechnicalBase

    Private _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            ' Built lazily and cached in _Info, so every later read returns the same object.
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Spread Indicator"
                    .Description = "The Spread Indicator Transform."
                    .UniqueGUID = "6688525B-510A-4FE9-9C46-4F5E542524E0"
                    .Tag = ""
                    .ChartType = AddinClassInfo.EnumChartType.OverBar
                    .AddinType = AddinClassInfo.EnumAddinType.Technical_Transform_Series
                    .Released = New Date(2015, 11, 3)
                    .Version = "1.0"

                End With
            End If
            Return _Info
        End Get
    End Property

    Public Function GetData(e As Spread_IndicatorSharedInput) As TechnicalOutput
        ' All calculation happens in the shared engine; this class adds only the add-in
        ' description.
        Return Global.A.Spread_IndicatorShared.GetData(e)
    End Function


End Class


Public NotInheritable Class Critical_Points_IndicatorInput
    Inherits CriticalPointSharedInput

    Sub New()

        Me.Period_Color = MyBase.GetPen(Colors.DarkOrange, 1)
    End Sub


End Class
Public NotInheritable Class Critical_Points_IndicatorIndicator
    Inherits TechnicalBase

    Private _Info As AddinClassInfo
    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If _Info Is Nothing Then
                _Info = New AddinClassInfo
                With _Info
                    .Title = "[i] Critical Points Indicator"
                    .Description = "The Critical Points Indicator Transform."
                    .UniqueGUID = "ED30160E-4922-4079-B1AA-F30A75F635DF"
                    .Tag = ""
                    .UpdateURLFolder = "http://updates.example/Install/AppFiles/"
                    .ChartType = AddinClassInfo.EnumChartType.OverBar
                    .AddinType = AddinClassInfo.EnumAddinType.Technical_Transform_Series
                    .Released = New Date(2015, 5, 1)
                    .Version = "1.0"

                End With
            End If
            Return _Info
        End Get
    End Property


    Public Function GetData(e As Critical_Points_IndicatorInput) As TechnicalOutput
        ' The input is passed as its CriticalPointSharedInput base, whose tolerance, price type
        ' and pen drive the engine.
        Return Global.A.CriticalPointsEngine.GetData(e)
    End Function


End Class
