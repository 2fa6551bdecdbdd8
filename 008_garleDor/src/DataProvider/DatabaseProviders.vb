Imports garleDor.Provider

Namespace DataProvider
''' <summary>The database providers in use (MasterApplication.ActiveDatabaseProviders); the primary one is the first.</summary>
Public NotInheritable Class DatabaseProviders
    Inherits List(Of DatabaseProvider)

    Public ReadOnly Property PrimaryProvider As DatabaseProvider
        Get
            Return Me.FirstOrDefault
        End Get
    End Property
End Class
End Namespace
