' Declares the nested enums and delegate types used by the GSChart user control: a work-status
' enum, handler signatures that pass a bar interval, chart type or bar time span (or nothing), and
' enums naming root menus and menu commands. Nothing here holds state or runs code.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports gsCommunication
Imports garleDorAddinExtensionLIB
Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data
Imports garleDor.Interfaces
Imports garleDor.Linx.Client
Imports garleDor.Linx.Common
Imports garleDor.Server.DAL
Imports garleDor.Utility
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.Common
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports Microsoft.Research.DynamicDataDisplay.PlotterGraphs

Partial Class GSChart
	Inherits UserControl
	Implements IExportMulitpleTypes, ILayout, ISubscribe, INotifyPropertyChanged, IDisposable

#Region "Delegates"
	''' <summary>
	''' Not_Busy is member zero, so it is the default value of any unset field of this type.
	''' </summary>
	Public Enum EnumChartWorkStatus
		Not_Busy
		DiaologOpen
		LoadingChart
	End Enum

	''' <summary>
	''' Same signature as OnChartIntervalChangeEventHandler below; only the parameter name differs.
	''' </summary>
	Public Delegate Sub OnIntervalChangeEventHandler(e As HistQuoteDataBaseRequest.EnumBarInterval)

	Public Delegate Sub OnChartIntervalChangeEventHandler(enumBarInterval As HistQuoteDataBaseRequest.EnumBarInterval)

	Public Delegate Sub OnChartTypeChangeEventHandler(enumChartTypes As HistQuoteDataBaseRequest.EnumChartTypes)

	Public Delegate Sub OnChartTimeSpanChangeEventHandler(enumBarTimeSpan As HistQuoteDataBaseRequest.EnumBarTimeSpan)

	Public Delegate Sub OnConfigurationChangedEventHandler()

	Public Delegate Sub OnIndicatorsChangedEventHandler()

	Public Delegate Sub OnLoadChartMenusEventHandler()

#End Region

	Public Enum EnumRootMenus
		EnumBarTimeSpan
		EnumChartTypes
		EnumBarInterval
		IOMemnu
		MenuCommands
	End Enum


	Public Enum MenuCommands
		''' <summary>
		''' Starting at 1 leaves no member at 0, so a default MenuCommands value matches no named
		''' command.
		''' </summary>
		Indicators = 1
	End Enum

End Class
