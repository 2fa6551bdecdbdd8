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

Partial Public Class GSChart

End Class
