Imports garleDor.Core

' MasterApplication's field initialisers (its Layout) name WPF types that Mono can't load: tests
' make the master without them, with the empty provider list Master.Start would fill; its
' applications are created on first use, as in the program.
Friend Module MasterWithoutWindows
    Friend Function NewMaster() As MasterApplication
        Dim m = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MasterApplication)), MasterApplication)
        GetType(MasterApplication).GetField("_ActiveProviders", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(m, New DataProvider.Providers)
        Return m
    End Function
End Module
