' Tracks a single value and its velocity with a two-state Kalman filter. The constructor leaves
' every array at zero, so Reset should run first to seed the noise terms, covariance and starting
' value. Each Update predicts forward by dt, corrects value and velocity with one gain taken from
' the value variance, and returns the new value. Value, Velocity, Variance and Predicition read
' that state without changing it.
Namespace VerySimpleKalman

''' <summary>
''' adaptation of http://forum.unity3d.com/threads/68294-Improved-Kalman-Filters
''' </summary>
Public NotInheritable Class Kalman1D

#Region "Params"


    ''' <summary>
    ''' Index 0 is the value, index 1 the velocity.
    ''' </summary>
    Private mState() As Double
    ''' <summary>
    ''' A flat 2x2 covariance: slot 0 is value variance, slots 1 and 2 are cross terms, slot 3 is
    ''' velocity variance.
    ''' </summary>
    Private m_covariance() As Double
    ''' <summary>
    ''' Process noise per covariance slot; Reset fills only slots 0 and 1, so slots 2 and 3 stay
    ''' zero.
    ''' </summary>
    Private m_q() As Double

    Private m_r As Double

    Private m_lastGain As Double

#End Region

    Property Value As Double
        Get
            Return mState(0)
        End Get
        Set(value__1 As Double)
            mState(0) = value__1
        End Set
    End Property


    Public ReadOnly Property Velocity As Double
        Get
            Return mState(1)
        End Get
    End Property


    Public Function Variance() As Double
        Return m_covariance(0)
    End Function
    Public Function Predicition(dt As Double) As Double
        Return mState(0) + dt * mState(1)
    End Function
    Public Function Variance(dt As Double) As Double
        ' Predicted value variance dt ahead, computed the way Update does it but leaving state
        ' unchanged.
        Return m_covariance(0) + dt * (m_covariance(2) + m_covariance(1)) + dt * dt * m_covariance(3) + m_q(0)
    End Function

    Public Property LastGain As Double
        Get
            Return m_lastGain
        End Get
        Protected Set(value As Double)
            m_lastGain = value
        End Set
    End Property

    Public Sub New()
        ReDim Me.mState(1)
        ReDim m_covariance(3)
        ReDim Me.m_q(3)
    End Sub
    Public Sub Reset(qx As Double, qv As Double, r As Double, pd As Double, ix As Double)
        Me.m_q(0) = qx
        Me.m_q(1) = qv
        Me.m_r = r
        ' Gives both the value and velocity variances the value pd, and the next line clears the
        ' cross terms.
        Me.m_covariance(0) = InlineAssignHelper(Me.m_covariance(3), pd)
        Me.m_covariance(1) = InlineAssignHelper(Me.m_covariance(2), 0.0)
        Me.mState(0) = ix
        Me.mState(1) = 0.0
    End Sub

    Public Function Update(m As Double, dt As Double) As Double
        Dim lastState As Double = Me.mState(0)
        'prediction 
        Me.mState(0) += dt * Me.mState(1)
        Me.m_covariance(0) = Me.m_covariance(0) + dt * (Me.m_covariance(2) + Me.m_covariance(1)) + dt * dt * Me.m_covariance(3) + Me.m_q(0)
        Me.m_covariance(1) = Me.m_covariance(1) + dt * Me.m_covariance(3) + Me.m_q(1)
        Me.m_covariance(2) = Me.m_covariance(2) + dt * Me.m_covariance(3) + Me.m_q(2)
        Me.m_covariance(3) = Me.m_covariance(3) + Me.m_q(3)
        ' correction 
        Dim dm As Double = m - Me.mState(0)
        ' The velocity innovation uses the change from the value before prediction, divided by dt,
        ' so a dt of zero divides by zero.
        Dim dmV As Double = ((m - lastState) / dt) - Me.mState(1)
        Dim sum As Double = Me.m_covariance(0) + Me.m_r
        ' Example: with covariance(0) equal to 1 and r equal to 1, k is 0.5, so the estimate moves
        ' halfway toward m.
        Dim k As Double = Me.m_covariance(0) / sum
        LastGain = k
        Me.mState(0) += dm * k
        Me.mState(1) += dmV * k
        ' Each covariance slot shrinks by the same factor, 1 - k.
        For i As Integer = 0 To 3
            Me.m_covariance(i) = Me.m_covariance(i) - k * Me.m_covariance(i)
        Next
        Return Me.mState(0)
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef a As T, b As T) As T
        a = b
        Return b
    End Function

End Class
End Namespace
