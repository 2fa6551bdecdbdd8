Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub TheSharedCoreLibraryLoads()
        Dim asm = Reflection.Assembly.Load("garleDorAddinExtensionLIB")
        Assert.Equal("garleDorAddinExtensionLIB", asm.GetName().Name)
    End Sub
End Class
