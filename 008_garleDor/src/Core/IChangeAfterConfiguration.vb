' Declares a single parameterless notification method that implementers must provide.
Namespace Core
    Public Interface IChangeAfterConfiguration
        Sub ConfigurationChanged()
    End Interface
End Namespace
