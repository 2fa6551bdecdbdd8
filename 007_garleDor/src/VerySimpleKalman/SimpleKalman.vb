' Smooths a stream of measurements with a scalar Kalman filter whose state is all Shared, so every
' caller feeds one common estimate. Update first recomputes the gain and error, then moves the
' estimate toward the measurement by that gain.
Namespace VerySimpleKalman
Public NotInheritable Class SimpleKalman
#Region "Params"
    Private Shared SIMPLEestimate_q, SIMPLEestimate_r As Double, SIMPLEerr_estimate As Double
    Private Shared SIMPLEkalman_gain As Double, SIMPLElastEstimate As Double

    Shared Sub New()
        SIMPLEestimate_q = 0.000001
        SIMPLEestimate_r = 0.000001
        SIMPLEerr_estimate = 1
        SIMPLElastEstimate = 0
    End Sub
#End Region

    Public Sub New()
    End Sub


    Public Shared Function Update(measurement As Double) As Double
        _measurementUpdate()
        SIMPLElastEstimate += (measurement - SIMPLElastEstimate) * SIMPLEkalman_gain

        Return SIMPLElastEstimate
    End Function

    Private Shared Sub _measurementUpdate()
        ' Starting from error 1 with q and r both 0.000001, the first gain is about 0.999999, so
        ' the first estimate nearly equals the measurement and the error falls to about 0.000001.
        SIMPLEkalman_gain = (SIMPLEerr_estimate + SIMPLEestimate_q) / _
            (SIMPLEerr_estimate + SIMPLEestimate_q + SIMPLEestimate_r)
        SIMPLEerr_estimate = SIMPLEestimate_r * (SIMPLEerr_estimate + SIMPLEestimate_q) / _
             (SIMPLEestimate_r + SIMPLEerr_estimate + SIMPLEestimate_q)
    End Sub




End Class


End Namespace
