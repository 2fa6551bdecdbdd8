Imports garleDor.Addin
''' <summary>
''' Abstract base for property extensions on local data. It adds nothing to
''' PropertyExtensionBase.
''' </summary>
<Serializable()> Public MustInherit Class LocalDataPropertyExtensionBase : Inherits PropertyExtensionBase ' ADDIN - Specify the type of addin here (indicators, indicators with price levels (pro), or automation)
#Region "Add reference to data properties" ' ADDIN - Add this code here to expose your algo data. 


#End Region

End Class
