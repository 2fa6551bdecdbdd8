Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows.Threading

Namespace Global.SylaTro.Collections.Advanced
    ''' <summary>
    ''' An ObservableCollection that worker threads may change: its change events are raised on the
    ''' dispatcher of the thread that made it (the views' thread), or on the changing thread when
    ''' that thread had none. The loop helpers walk a copy of the items, so the loop body may add or
    ''' remove items.
    ''' </summary>
    <Serializable>
    Public Class MTObservableCollection(Of T)
        Inherits ObservableCollection(Of T)

        ''' <summary>The dispatcher of the thread that made the collection, if that thread has one.</summary>
        <NonSerialized> Private ReadOnly _Dispatcher As Dispatcher = Dispatcher.FromThread(Threading.Thread.CurrentThread)

        Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
            If _Dispatcher IsNot Nothing AndAlso Not _Dispatcher.CheckAccess Then
                _Dispatcher.Invoke(New Action(Of NotifyCollectionChangedEventArgs)(AddressOf RaiseCollectionChanged), e)
            Else
                RaiseCollectionChanged(e)
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
            If _Dispatcher IsNot Nothing AndAlso Not _Dispatcher.CheckAccess Then
                _Dispatcher.Invoke(New Action(Of ComponentModel.PropertyChangedEventArgs)(AddressOf RaisePropertyChanged), e)
            Else
                RaisePropertyChanged(e)
            End If
        End Sub

        Private Sub RaiseCollectionChanged(e As NotifyCollectionChangedEventArgs)
            MyBase.OnCollectionChanged(e)
        End Sub

        Private Sub RaisePropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
        End Sub

        ''' <summary>Runs f on each item of a copy of the list (from the last when forRemoval), skipping Nothing.</summary>
        Protected Shared Sub ForLoopSafeHelper(items As IList(Of T), f As Action(Of T), Optional forRemoval As Boolean = False)
            Dim copy = items.ToList
            If forRemoval Then copy.Reverse()
            For Each i In copy
                If i IsNot Nothing Then f(i)
            Next
        End Sub

        ''' <summary>Runs f on the items of a copy of the list in parallel, skipping Nothing.</summary>
        Protected Shared Sub ForLoopParallelSafeHelper(items As IList(Of T), f As Action(Of T))
            Threading.Tasks.Parallel.ForEach(items.ToList.Where(Function(i) i IsNot Nothing), f)
        End Sub
    End Class
End Namespace
