' Reports service states as GenericResponse values whose Data defaults to Stopped and is replaced
' only when the check succeeds, and failures are recorded on the response instead of being thrown.
' One method infers Running from a ping through the LinxClient given at construction, and the
' other reads ServiceController status for a named service on a given machine.
Imports garleDor.Linx.Client
Imports System.Runtime.InteropServices

Namespace garleDor.Linx
<ClassInterface(ClassInterfaceType.AutoDual), ComVisibleAttribute(True)> _
<Serializable()> _
Public Class ServicesHelper
    Private _client As LinxClient


    Public Sub New(ByVal c As LinxClient)
        _client = c
    End Sub

    ''' <summary>
    ''' Gets the state of the onTime System Info Service
    ''' </summary>
    Public Function GetSystemInfoServiceState() As Response.GenericResponse(Of ServiceProcess.ServiceControllerStatus)

        Dim res As New Response.GenericResponse(Of ServiceProcess.ServiceControllerStatus)
        res.Data = ServiceProcess.ServiceControllerStatus.Stopped
        Try

            'first check if we can connect
            _client.SystemInfo.Ping()
            ' Running is inferred only from Ping returning without an exception.
            res.Data = ServiceProcess.ServiceControllerStatus.Running

        Catch ex As Exception
            res.AddError(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Gets the state of a service
    ''' </summary>
    ''' <param name="ServiceName">The name of the service.</param>
    Public Function GetServiceState(ByVal ServiceName As String, ByVal machineName As String) As Response.GenericResponse(Of ServiceProcess.ServiceControllerStatus)

        Dim res As New Response.GenericResponse(Of ServiceProcess.ServiceControllerStatus)
        res.Data = ServiceProcess.ServiceControllerStatus.Stopped
        Try

            ' An unknown service or unreachable machine throws here, leaving Data as Stopped.
            Using sc = New ServiceProcess.ServiceController(ServiceName, machineName)
                res.Data = sc.Status
            End Using

        Catch ex As Exception
            res.AddError(ex)
        End Try
        Return res
    End Function


End Class
End Namespace
