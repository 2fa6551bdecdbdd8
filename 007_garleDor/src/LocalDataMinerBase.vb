''' <summary>
''' Abstract, serializable base for local data miners that adds nothing to DataMinerAddinBase.
''' </summary>
<Serializable>
Public MustInherit Class LocalDataMinerBase
    Inherits Addin.DataMinerAddinBase

End Class
