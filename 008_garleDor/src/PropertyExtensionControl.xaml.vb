Partial Public NotInheritable Class PropertyExtensionControl
    Implements IDisposable

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property PropertyInfo() As Data.PropertyInfoShell
    Public Property MouseDownAction As Action(Of PropertyExtensionControl)

    ''' <summary>
    ''' True shows the grid at full opacity; false returns it to the dimmed 0.25 it starts with in
    ''' XAML.
    ''' </summary>
    Public WriteOnly Property Indicator As Boolean
        Set(value As Boolean)
            If value Then
                IndicatorGrid.Opacity = 1
            Else
                IndicatorGrid.Opacity = 0.25
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any exception from the action is swallowed; with no action set, a click does nothing.
    ''' </summary>
    Private Sub PropertyExtensionControl_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        Try
            If MouseDownAction IsNot Nothing Then MouseDownAction.Invoke(Me)
        Catch

        End Try
    End Sub

#Region "IDisposable Implementation"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Releases the two references only; repeated calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Me.PropertyInfo = Nothing
                Me.MouseDownAction = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

#End Region

End Class
