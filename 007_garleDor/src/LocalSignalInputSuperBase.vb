''' <summary>
''' Signal input holder with the same members as the technical one. Friend members are reachable
''' outside the assembly only through ISupportInternalTechnicalInputsAndOuput.
''' </summary>
<Serializable>
Public Class LocalSignalInputSuperBase
    Inherits Addin.SignalInput
    Implements IDisposable, Interfaces.ISupportInternalTechnicalInputsAndOuput

#Region "Members"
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

    ''' <summary>
    ''' Untyped result slot, so readers and writers must agree on its element types.
    ''' </summary>
    Friend Property [OutputData] As Object() Implements Interfaces.ISupportInternalTechnicalInputsAndOuput.OutputData

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Once the flag is set, later calls skip the clearing.
        If Not Me.disposedValue Then
            If disposing Then
                ' Dropping references lets the price buffers be collected while this object is
                ' still reachable. Afterwards arrays are Nothing and indexes are 0.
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
        ' Runs regardless of disposing, so a call with False marks the object disposed without
        ' clearing anything.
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
