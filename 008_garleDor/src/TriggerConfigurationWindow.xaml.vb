#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

#End Region

Partial Public NotInheritable Class TriggerConfigurationWindow
    Inherits Window
    Implements IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Sub Dispose(disposing As Boolean)
        ' Only sets the flag, so repeat calls do nothing; nothing is released here.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " CTor "
    ''' <summary>
    ''' Instanatiates <c>TriggerConfigurationWindow</c> object.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region " Properties / Fields "
    ''' <summary>
    ''' Gives the caller the hosted TriggerConfiguration control, so the settings can be read once
    ''' ShowDialog returns.
    ''' </summary>
    Public ReadOnly Property Form As TriggerConfiguration
        Get
            Return Me.CFG
        End Get
    End Property
#End Region


    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        ' Setting DialogResult is allowed only when the window was opened with ShowDialog;
        ' otherwise WPF throws InvalidOperationException. ShowDialog then returns True.
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub ChartConfigurationWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
