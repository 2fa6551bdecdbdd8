' Keeps a lazily created Linx host in step with the Linx settings held by the master application's
' configuration. The constructor binds those settings with WithEvents. Each property or state
' change copies the host, binding and buffer limits onto the host, then starts or stops its
' services according to Enabled. Start runs the same sync and afterwards starts services when
' Run_at_Startup is set. Exceptions from starting or stopping are collected in Errors rather than
' thrown.
Imports garleDor.Core.garleDorMEAT.Infra.Interfaces
Imports garleDor.Linx.API

Namespace Core

    <Serializable>
    Public NotInheritable Class LinxApplication
        Inherits BaseApplication

        Private _host As Linx.Host.LinxHost
        ''' <summary>
        ''' Created on first access and given the master reference once; later reads reuse the same
        ''' instance, so every update below targets one host.
        ''' </summary>
        Friend ReadOnly Property Host() As Linx.Host.LinxHost
            Get
                If _host Is Nothing Then
                    _host = New Linx.Host.LinxHost
                    _host.Configuration.Master = Master
                End If

                Return _host
            End Get
        End Property

        Private WithEvents LocalConfiguration As Settings.LinxSetting
        Public Sub New(m As MasterApplication)
            MyBase.New(m)
            LocalConfiguration = m.Applications.Config.Linx
        End Sub

        Public Overrides Sub Start()
            Update_LinxHost_Configuration()
            Try
                If LocalConfiguration.Run_at_Startup Then

                    ' This runs after the Enabled pass in Update_LinxHost_Configuration, so with
                    ' Run_at_Startup set the services end up running even when Enabled is False.
                    If Not Host.IsRunning Then
                        Host.StartServices()
                    End If

                End If
            Catch ex As Exception
                Errors.Add(ex)
            End Try

        End Sub

        Private Sub Update_LinxHost_Configuration()

            ' Settings are copied before the start/stop decision so that services started below
            ' see the current values.
            With Host.Configuration
                .Host = LocalConfiguration.Host
                .HttpGetEnabled = LocalConfiguration.HttpGetEnabled
                .HttpsGetEnabled = LocalConfiguration.HttpsGetEnabled
                .BindingType = LocalConfiguration.BindingType
                .MaxBufferPoolSize = LocalConfiguration.MaxBufferPoolSize
                .MaxBufferSize = LocalConfiguration.MaxBufferSize
                .MaxConnections = LocalConfiguration.MaxConnections
                .MaxReceivedMessageSize = LocalConfiguration.MaxReceivedMessageSize
            End With

            Try

                If LocalConfiguration.Enabled Then
                    If Not Host.IsRunning Then
                        Host.StartServices()
                    End If
                Else
                    If Host.IsRunning Then
                        Host.StopServices()
                    End If
                End If

            Catch ex As Exception
                Errors.Add(ex)
            End Try


        End Sub

        Private Sub LocalConfiguration_OnStateChanged() Handles LocalConfiguration.OnStateChanged
            Update_LinxHost_Configuration()
        End Sub

        Private Sub LocalConfiguration_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles LocalConfiguration.PropertyChanged
            Update_LinxHost_Configuration()
        End Sub

    End Class

End Namespace
