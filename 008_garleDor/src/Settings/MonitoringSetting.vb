' Holds the monitoring options as a serializable, bindable settings object: logging on or off,
' saving logs on exit, how many logs to keep, benchmarking on or off, and caps on log events and
' benchmarks. Each property setter stores its value and then raises OnStateChanged, so listeners
' hear about every assignment as it happens. EndEdit raises OnEndEdit, while BeginEdit and
' CancelEdit do nothing.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Settings
<Serializable(), Bindable(True)>
Public NotInheritable Class MonitoringSetting
    Inherits ConfigSetting
    Implements IEditableObject

#Region "Events"
    Public Event OnEndEdit()
    ''' <summary>
    ''' Raised by every setter, even when the new value equals the stored one.
    ''' </summary>
    Public Event OnStateChanged()
#End Region

    ''' <summary>
    ''' Enables/ disables event logging services. Note this should only be enable for system diagnosis. 
    ''' </summary>
    <Display(Description:="Enables/ disables event logging services. Note this should only be enable for system diagnosis.")>
    Public Property Logging_Enabled As Boolean 
        Get
            Return _LoggingEnabled
        End Get
        Set(ByVal value As Boolean)
            _LoggingEnabled = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _LoggingEnabled As Boolean

    ''' <summary>
    ''' Saves recent logs when exiting garleDor.
    ''' </summary>
    <Display(Description:="Saves recent logs when exiting garleDor.")>
    Public Property Auto_Save_Logs_On_Exit As Boolean 
        Get
            Return _LoggingSaveOnExitEnabled
        End Get
        Set(ByVal value As Boolean)
            _LoggingSaveOnExitEnabled = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _LoggingSaveOnExitEnabled As Boolean

    ''' <summary>
    ''' The number of logs to retain after exiting garleDor.
    ''' </summary>
    <Display(Description:="Number of logs to retain.")>
    Public Property Logs_to_Retain As Integer
        Get
            Return _Max_Logs_To_retain
        End Get
        Set(value As Integer)
            ' Values below 3 are raised to 3, so setting 1 stores 3. There is no upper bound.
            If value < 3 Then value = 3
            _Max_Logs_To_retain = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    ''' <summary>
    ''' The default of 10 is set by the field initializer, which skips the clamp and raises no
    ''' event.
    ''' </summary>
    Dim _Max_Logs_To_retain As Integer = 10

    ''' <summary>
    ''' Enables/ disables benchmarking services. Note this should only be enable for system diagnosis. 
    ''' </summary>
    <Display(Description:="Enables/ disables benchmarking services. Note this should only be enable for system diagnosis.")>
    Public Property Benchmarking_Enabled As Boolean 
        Get
            Return _BenchmarkingEnabled
        End Get
        Set(ByVal value As Boolean)
            _BenchmarkingEnabled = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _BenchmarkingEnabled As Boolean


    ''' <summary>
    ''' Max log events allowed.
    ''' </summary>
    <Display(Description:="Limits the amount of log events allowed. Zero denotes no limit.")>
    Public Property Logging_Max As Integer
        Get
            Return _LoggingMaxDepth
        End Get
        Set(value As Integer)
            ' Nothing is clamped here. The Display text treats zero as no limit, and negative
            ' values are stored as given.
            _LoggingMaxDepth = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _LoggingMaxDepth As Integer = 10000

    ''' <summary>
    ''' Max number of benchmarks allowed.
    ''' </summary>
    <Display(Description:="Limits the amount of benchmarks allowed. Zero denotes no limit.")>
    Public Property Benchmark_Max As Integer
        Get
            Return _BenchmarkMaxDepth
        End Get
        Set(value As Integer)
            _BenchmarkMaxDepth = value
            RaiseEvent OnStateChanged()
        End Set
    End Property
    Dim _BenchmarkMaxDepth As Integer = 10000

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    ''' <summary>
    ''' Nothing is restored on cancel, so values assigned during the edit stay, and their
    ''' OnStateChanged events have already fired.
    ''' </summary>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        ' Only signals listeners; the values were already committed by the setters.
        RaiseEvent OnEndEdit()
    End Sub
End Class
End Namespace
