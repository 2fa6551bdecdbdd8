Namespace License

    ''' <summary>
    ''' A licence description: which part of the product (scope, range) an add-in or a user's
    ''' product licence covers, the least account type it needs and the membership date it pivots on.
    ''' It only describes; no key is made from it and nothing here grants or checks access.
    ''' </summary>
    <Serializable()> Public Class garleDorLicense

        Public Enum EnumLicenseScopeRange
            Addin
            Editor
            OneMonth
            ThreeMonth
        End Enum

        Public Enum EnumLicenseScope
            [Class]
            ModifySignalOptimizationOptimize
            Trading
            Live_Trading
            Strategy_Plot
            User_Defined_Alert
        End Enum

        Public Enum EnumLicenseAccountType
            Free = 0
            Broker_Replicator_Monthly = 1
            Broker_Replicator_Quarterly = 2
            FXStrategyVault_Quarterly = 3
        End Enum

        Public Property LicenseScopeRange As EnumLicenseScopeRange
        Public Property LicenseScope As EnumLicenseScope
        Public Property LicenseMinimumAccountType As EnumLicenseAccountType
        Public Property MemberShipDatePivot As Date

        Public Overrides Function ToString() As String
            Return String.Format("{0} / {1} (from {2})", LicenseScopeRange, LicenseScope, LicenseMinimumAccountType).Replace("_", " ")
        End Function

    End Class

End Namespace
