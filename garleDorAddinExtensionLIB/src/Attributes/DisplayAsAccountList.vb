Namespace Attributes

    ''' <summary>
    ''' Shows a string property as a list of the trading accounts.
    ''' The usage name is DisplayAsAccountListAttribute, which derives from this class, so a check for either type finds it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public Class DisplayAsAccountList : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class DisplayAsAccountListAttribute : Inherits DisplayAsAccountList
    End Class

End Namespace
