Option Strict On
Option Explicit On

Imports garleDor.Addin
Imports garleDor.Data.HistoricalDataPoint
Imports garleDor.Interfaces

#Region " TTS OBV Als "


#End Region '' TTS OBV
