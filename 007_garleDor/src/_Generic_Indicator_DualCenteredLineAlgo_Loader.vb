#Region " Price Sampler "


#End Region '' Price Sampler
#Region " Swing Point "


#End Region '' Swing Point

#Region "Zig Zag"

#End Region '' Zig Zag


#Region "Kalman Filter Line"


#End Region '' Kalman Filter Line
