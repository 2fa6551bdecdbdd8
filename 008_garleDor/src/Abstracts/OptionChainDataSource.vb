' Exposes a filtered, bindable view of the option chain pool. FilterByTypeAndExpiration puts the
' request into the shared filter and registers it in the request pool under this instance's
' ItemGUID. It then calls UpdateData, which binds the view to the pool's items once and installs a
' filter that consults that filter. End-of-update notifications are forwarded only between a
' filter call and UnBind.
Imports System.ComponentModel
Imports System.Windows.Data
Imports garleDor.Data.DataContainers
Imports garleDor.Interfaces

Namespace Abstracts
<Serializable()>
<Bindable(True)>
Public NotInheritable Class OptionChainDataSource : Implements ISubscribe, IDisposable
    Public Sub New()
        ItemGUID = Guid.NewGuid.ToString
    End Sub
    Public Property ItemGUID As String Implements ISubscribe.ItemGUID

    Private WithEvents OptionChain As CollectionViewSource = New CollectionViewSource

    Event OnCollectionChangedEndUpdate(ByVal sender As System.Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

    ReadOnly Property DataSource As CollectionViewSource
        Get
            Return OptionChain
        End Get
    End Property

    Private WithEvents OptionChainSource As GSObservableCollection ' only for the syncronization


    ''' <summary>
    ''' Holds only the latest request, because each filter call clears it before adding; the view's
    ''' filter lambda reads this field on each evaluation.
    ''' </summary>
    Dim f As New BaseFilter
    Public Sub FilterByTypeAndExpiration(ByVal s As DataPoolManager, o As OptionChainRequest)

        ' Forwarding is switched on here, so subscribers get end-of-update events only after a
        ' request has been made.
        AllowEvents = True
        f.Clear()
        f.Add(o)
        s.Pools(DataPoolManager.EnumServicesSubTypes.OptionChainRequest).AddIfNotExist(o, ItemGUID)
            UpdateData(s.Pools(DataPoolManager.EnumServicesSubTypes.OptionChain))

    End Sub
    Public Sub UpdateData(ByVal p As DataPool)
        ' The view is bound only on the first call; later calls keep the original pool and filter
        ' lambda, so a new request takes effect through f alone.
        If OptionChain.Source Is Nothing Then
            OptionChainSource = p.Items
            OptionChain.Source = OptionChainSource

            With OptionChain.View
                .Filter = Function(item As OptionChainBase)
                              Return f.FilterByOptionChainTypeAndExpiration(item)
                          End Function
            End With
        End If
    End Sub
    Dim AllowEvents As Boolean
    Private Sub OptionChainSource_CollectionChangedEndUpdate(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles OptionChainSource.CollectionChangedEndUpdate
        If AllowEvents Then RaiseEvent OnCollectionChangedEndUpdate(sender, e)
    End Sub
    Public Sub UnBind()
        AllowEvents = False
        Try
            If OptionChain.Source IsNot Nothing Then
                ' Any exception here, such as a source that is not a GSObservableCollection
                ' failing the cast, is swallowed so unbinding never throws.
                RemoveHandler DirectCast(OptionChain.Source, GSObservableCollection).CollectionChangedEndUpdate, AddressOf OptionChainSource_CollectionChangedEndUpdate
            End If
        Catch
        End Try
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                UnBind()
                Me.ItemGUID = Nothing
                ' Source is cleared before the field is dropped so the view no longer holds the
                ' pool's items.
                OptionChain.Source = Nothing
                OptionChain = Nothing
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

End Class
End Namespace
