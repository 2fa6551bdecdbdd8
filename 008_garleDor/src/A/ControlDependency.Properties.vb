Namespace Global.A
    Partial Friend Class ControlDependency
        ''' <summary>Set once Dispose has run.</summary>
        Private disposedValue As Boolean
        ''' <summary>
        ''' Dispose sets ControlName, DependacyName and Convertor to Nothing, but only on its first
        ''' call.
        ''' </summary>
        Friend Property ControlName As String
        Friend Property DependacyName As String
        Friend Property Convertor As System.Windows.Data.IValueConverter
    End Class
End Namespace
