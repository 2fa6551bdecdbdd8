Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop.Excel


Imports garleDor.Abstracts
Imports garleDor.Addin
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Data.PriceInformation
Imports garleDor.Interfaces
Imports garleDor.Tools
Imports garleDor.Tools.ExtensionMethods
Imports garleDor.Tools.PriceTools


#Region "Laguerre RSI"


#End Region '' Laguerre_RSI

#Region " Elder Ray "


#End Region '' Elder Ray

#Region "Chaikin Money Flow"


#End Region '' Chaikin Money Flow

#Region " On Balance Volume "


#End Region '' On Balance Volume

#Region " Fisher Transform "


#End Region '' Fisher Transform
