' Keeps calendar items through GenericItemsApplication; its SaveItems and Start overrides only
' call the base versions.
Namespace Core

    <Serializable()> Public NotInheritable Class CalendarApplication
        Inherits GenericItemsApplication

        Sub New(ByVal m As Core.MasterApplication, ByVal d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
        End Sub

        Public Overrides Sub SaveItems()
            MyBase.SaveItems()
        End Sub
        Public Overrides Sub Start()
            MyBase.Start()
        End Sub


        ''' <summary>
        ''' Returns a router that carries no work. Applications.ProcessBackGroundService does not
        ''' dispatch NDR_Calendar_Processing to this method.
        ''' </summary>
        Friend Overrides Function ProcessBackGroundService() As Data.DataContainers.DataRouter
            Dim s As Data.DataContainers.DataRouter = New Data.DataContainers.DataRouter(Data.DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_Calendar_Processing, Nothing, Data.DataContainers.DataRouter.EnumDataRouterType.System_Processor)


            Return s
        End Function

    End Class
End Namespace
