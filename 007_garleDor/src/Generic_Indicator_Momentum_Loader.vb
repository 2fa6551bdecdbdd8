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

#Region " Rate Of Change Base "


#End Region '' rate of change


#Region " Chande Momentum Oscillator "


#End Region '' "Chande Momentum Oscillator"

#Region "Commodity Channel Index"


#End Region '' Commodity Channel Index

#Region "Williams %R"

#End Region '' "Williams %R"

#Region "Relative Strength Index"


#End Region '' Relative Strength Index

#Region "Stochastic"


#End Region '' Stochastic

#Region "Stochastic Fast"


#End Region '' Stochastic Fast

#Region "StochRSI"


#End Region '' StochRSI
