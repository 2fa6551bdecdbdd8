Namespace Abstracts

    ''' <summary>The program activities the messaging application announces (start-up, permissions, orders, fills, robots), each of which can play a sound.</summary>
    <Serializable()> Public Class ActivityEvent
        Inherits BaseAbstract

        ''' <summary>
        ''' Members are numbered from 0 in declaration order (EMResourceAvailable = 0 up to
        ''' AutoTrade = 21). Inserting a member anywhere but the end shifts the number of every
        ''' member after it. Orders, executions and rejected cancellations each have separate
        ''' practice and live members, so the two can be told apart.
        ''' </summary>
        Public Enum EnumActivityEventType
            EMResourceAvailable
            EMResourceUnavailable
            Price_Activity_Update
            Fill_Activity_Update
            CloseApp_Activity_Update
            PermissionRequested
            PermissionGranted
            PermissionDenied
            ActivityEventPracticeOrder
            ActivityEventLiveOrder
            ActivityEventPracticeExecution
            ActivityEventLiveExecution
            ActivityEventPracticeCancelRejected
            ActivityEventLiveCancelRejected
            Robot_Position_Closed
            All_robots_online
            All_robots_taken_offline
            Orders_Practice_Orders_Removed
            ShutDown
            Startup
            Complete
            AutoTrade
        End Enum

    End Class

End Namespace
