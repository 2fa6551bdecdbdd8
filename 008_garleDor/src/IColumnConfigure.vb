' Declares one method through which implementers receive an ItemInOrOutManager instance.
Imports garleDor.Core

Public Interface IColumnConfigure
    Sub OnColumnConfigureCommit(ByVal a As ItemInOrOutManager)
End Interface
