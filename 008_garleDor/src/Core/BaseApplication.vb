' Base class for the sub-applications. It keeps the owning MasterApplication, creates an error
' collection on demand, and supplies empty Start and ShutDown hooks for derived classes to
' override. Load and Save read and write a data store as XML through Master's IO application.
' Dispose drops the held references, and the system-state report defaults to none.
Imports garleDor.Abstracts
Imports garleDor.Abstracts.BaseAbstract
Imports garleDor.Interfaces
Imports System.Xml.Linq
Namespace Core
    <Serializable()> Public Class BaseApplication
        Implements IDisposable, IReportCurrentSystemState

        Private _Master As MasterApplication
        Private _Errors As Errors

        Sub New(ByVal e As Core.MasterApplication)
            Me._Master = e
        End Sub
        Public ReadOnly Property Errors As Errors
            Get
                ' Errors is created on first read, so this property returns a collection even
                ' after Dispose has cleared the field.
                If _Errors Is Nothing Then _Errors = New Errors
                Return _Errors
            End Get
        End Property
        Public Overridable Sub Start()

        End Sub
        Public Overridable Sub ShutDown()

        End Sub
        Public ReadOnly Property Master As MasterApplication
            Get
                Return _Master
            End Get
        End Property


        ''' <summary>
        ''' Returns whatever the IO application reads for store s; nothing is parsed or validated
        ''' here.
        ''' </summary>
        Protected Friend Function Load(ByVal s As IOApplication.EnumDataStore) As XDocument
            Return Master.Applications.IO.loadStoreAsXML(s)
        End Function
        ''' <summary>
        ''' Writes every item under a single root element built from this application. Null entries
        ''' are skipped. Each item's IsDirty is cleared only after the store is written.
        ''' Any exception is passed on to the caller, and the items then stay marked dirty.
        ''' </summary>
        Protected Friend Sub Save(ByVal c As IEnumerable(Of BaseAbstract), ByVal t As IOApplication.EnumDataStore)
            Dim x As XDocument = New XDocument
            Dim j As XElement
            Dim saved As New List(Of BaseAbstract)
            Try
                ' Each non-null item is cast to SuperSubBaseAbstract for its Save element, so an
                ' item of any other BaseAbstract type throws and nothing is written.
                j = SuperSubBaseAbstract.CreateNewXElement(Me)
                c.ToList.ForEach(Sub(o As BaseAbstract)
                                     If Not IsNothing(o) Then j.Add(CType(o, SuperSubBaseAbstract).Save) : saved.Add(o)
                                 End Sub)
                x.Add(j)

                Master.Applications.IO.SaveStore(t, x)
                saved.ForEach(Sub(o As BaseAbstract) o.IsDirty = False)


            Catch
                Throw
            End Try
        End Sub


#Region "IDisposable Support"

        Private disposedValue As Boolean ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue is set even when disposing is False, so a later Dispose(True) will not
            ' clear the references.
            If Not Me.disposedValue Then
                If disposing Then
                    Me._Master = Nothing
                    Me._Errors = Nothing

                End If

            End If
            Me.disposedValue = True

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)

        End Sub
#End Region
        ''' <summary>
        ''' By default no report exists: IHaveSystemStateReport returns False and this returns
        ''' Nothing.
        ''' </summary>
        Public Overridable Function GetSystemStateReport() As SystemStateReport Implements IReportCurrentSystemState.GetSystemStateReport
            Return Nothing
        End Function

        Public Overridable Function IHaveSystemStateReport() As Boolean Implements IReportCurrentSystemState.IHaveSystemStateReport
            Return False
        End Function
    End Class
End Namespace
