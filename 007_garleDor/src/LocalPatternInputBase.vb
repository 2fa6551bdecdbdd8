''' <summary>
''' Same members as the technical input holder, but as public fields. It does not implement
''' ISupportInternalTechnicalInputsAndOuput.
''' </summary>
<Serializable>
Public Class LocalPatternInputBase
    Inherits Addin.CandleStickPatternInput
    Implements IDisposable

    ''' <summary>
    ''' In Volume values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_VolumeValues] As Double()
    ''' <summary>
    ''' Out
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Public [Out_ReturnValues] As Double()
    ''' <summary>
    ''' Value length 
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Public [Out_ValuesLength] As Integer


    ''' <summary>
    ''' Close values input
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_CloseValues] As Double()
    ''' <summary>
    ''' Open values input
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_OpenValues] As Double()
    ''' <summary>
    ''' High values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_HighValues] As Double()
    ''' <summary>
    ''' Low values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_LowValues] As Double()
    ''' <summary>
    ''' Left index bound
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_StartIndex] As Integer
    ''' <summary>
    ''' Right index bound
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Public [In_EndIndex] As Integer


    ''' <summary>
    ''' Out begin index
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Public [Out_BeginIndex] As Integer
    ''' <summary>
    ''' Out return values integer
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Public [Out_ReturnValuesInteger] As Integer()

    Private _OutputData As Object()

    ''' <summary>
    ''' Only OutputData is a property. It gets and sets the backing field with no checks.
    ''' </summary>
    Public Property [OutputData] As Object()
        Get
            Return _OutputData
        End Get
        Set(value As Object())
            _OutputData = value
        End Set
    End Property

    ''' <summary>
    ''' Always returns True for this class.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Repeat calls do nothing once the flag is set.
        If Not Me.disposedValue Then
            If disposing Then
                ' Clearing the references frees the buffers for collection. Afterwards arrays are
                ' Nothing and indexes are 0.
                [In_VolumeValues] = Nothing
                [Out_ReturnValues] = Nothing
                Out_ValuesLength = 0

                In_CloseValues = Nothing
                In_OpenValues = Nothing
                In_HighValues = Nothing
                In_LowValues = Nothing
                In_StartIndex = 0
                In_EndIndex = 0
                Out_BeginIndex = 0
                Out_ReturnValuesInteger = Nothing
                OutputData = Nothing

            End If
        End If
        ' Marked disposed even when called with disposing False.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

#End Region


End Class
