''' <summary>
''' Input and output holder for internal technical calculations. Members are Friend, so code outside
''' the assembly reaches them only through the ISupportInternalTechnicalInputsAndOuput interface.
''' </summary>
<Serializable>
Public Class LocalTechnicalBaseWithInputOutPuts
    Inherits Addin.TechnicalInput
    Implements IDisposable, Interfaces.ISupportInternalTechnicalInputsAndOuput


#Region "Members"

#Region "Input"

    ''' <summary>
    ''' In Volume values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_VolumeValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_VolumeValues
    ''' <summary>
    ''' Out
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Friend Property [Out_ReturnValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ReturnValues
    ''' <summary>
    ''' Value length 
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Friend Property [Out_ValuesLength] As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ValuesLength
    ''' <summary>
    ''' Close values input
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_CloseValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_CloseValues
    ''' <summary>
    ''' Open values input
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_OpenValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_OpenValues
    ''' <summary>
    ''' High values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_HighValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_HighValues
    ''' <summary>
    ''' Low values
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_LowValues] As Double() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_LowValues
    ''' <summary>
    ''' Left index bound
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_StartIndex] As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_StartIndex
    ''' <summary>
    ''' Right index bound
    ''' </summary>
    ''' <remarks>[In]</remarks>
    Friend Property [In_EndIndex] As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.In_EndIndex
#End Region


#Region "Output"
    ''' <summary>
    ''' Out begin index
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Friend Property [Out_BeginIndex] As Integer Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_BeginIndex
    ''' <summary>
    ''' Out return values integer
    ''' </summary>
    ''' <remarks>[In/Out]</remarks>
    Friend Property [Out_ReturnValuesInteger] As Integer() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.Out_ReturnValuesInteger
#End Region

    ''' <summary>
    ''' Untyped result slot. Nothing here fixes its element types, so whoever reads it must agree
    ''' with whoever fills it.
    ''' </summary>
    Friend Property [OutputData] As Object() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.OutputData


#End Region


#Region "Dispose"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second Dispose call skips the clearing because the flag is already set.
        If Not Me.disposedValue Then
            If disposing Then
                ' Dropping the array references lets the price buffers be collected even while
                ' this object stays reachable. Afterwards every array is Nothing and every index
                ' is 0.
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
        ' This is set outside the disposing check, so a call with False also marks the object
        ' disposed without clearing anything.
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

    ''' <summary>
    ''' Always returns True for this class in place of the base implementation.
    ''' </summary>
    Public Overrides Function IsSafeRequest() As Boolean
        Return True
    End Function

End Class
