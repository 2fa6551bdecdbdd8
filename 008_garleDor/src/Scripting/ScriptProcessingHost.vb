' Host object whose copy constructor copies a ScriptBase by passing its Save result to the
' inherited Load.
Imports System.ComponentModel

Namespace Scripting
<Serializable()> _
<Bindable(True)> _
Public NotInheritable Class ScriptProcessingHost
    Inherits Abstracts.BaseAbstract

    Public Sub New()
    End Sub

    Public Sub New(ByVal e As ScriptBase)
        MyBase.New()
        Me.Load(e.Save)
    End Sub

End Class
End Namespace
