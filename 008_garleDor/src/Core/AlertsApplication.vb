' Checks stored alerts against market conditions, emails each alert whose conditions hold, and
' then applies that alert's completion action. The background pass (ProcessBackGroundService,
' run_Alerts, ProcessAlert, Alert, registerAlertActivations) only marks items and sets
' HasPendingForegroundServiceTask. The foreground pass then removes marked items, syncs their
' status and raises AfterItemsSynced. Text-message results come back through
' SendTextMessageCompleted, keyed by item GUID.
Imports System.Collections.ObjectModel
Imports garleDor.Abstracts
Imports garleDor.Data
Imports garleDor.Addin
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Reactive.Linq

Namespace Core

    <Serializable()> Public NotInheritable Class AlertsApplication
        Inherits GenericItemsApplication

        Public Event AfterItemsSynced()
        Public Event OnNewWindowedAlert(ByVal a As Abstracts.AlertItem)

        Sub New(ByVal m As Core.MasterApplication, ByVal d As IOApplication.EnumDataStore)
            MyBase.New(m, d)
            WindowedAlerts = New ObservableCollection(Of AlertItem)
        End Sub
        Public Property WindowedAlerts As ObservableCollection(Of AlertItem)

        ''' <summary>
        ''' Deletes the alert's stored file in the ALERTS subdirectory before removing the alert
        ''' from Items.
        ''' </summary>
        Friend Sub RemoveAlert(ByVal n As AlertItem)
            Master.Applications.IO.DeleteStore(n.GetFilename, AddInSystemInfoApplication.EnumSubDirectory.ALERTS)
            Me.Items.Remove(n)
        End Sub
        Public Overrides Sub Start()
            MyBase.Start()
        End Sub
        Friend Sub Alert(ByVal a As AlertItem)
            Select Case a.Target
                Case AlertItem.EnumAlertTarget.Email
                    Dim e As String = a.Email
                    ' VB string equality treats Nothing and "" alike, so an empty address also
                    ' falls through: first the alert's own address, then the configured recipient,
                    ' then the current user's address.
                    If e = Nothing Then e = Master.Applications.Config.Email.Email_To
                    If e = Nothing Then e = Master.CurrentUser.EmailAddress
                    If e = Nothing Then
                        ' Exit Select skips the send, but registerAlertActivations below still
                        ' runs with True, so the completion action is applied even when no address
                        ' was found.
                        a.Errors.Add("No Email Address associated with alert.") : Exit Select
                    Else
                        a.SetAsProcessingQuietly()

                        Master.Applications.Messaging.SendEmail("garleDor : Alert! : " & a.Title, _
                                                            a.GetEmailMessage, _
                                                            Master.Applications.Config.Email.Email_From, e, _
                                                            MessagingApplication.EnumReturnRoute.Alerts, a.ItemGUID
                                                            )
                    End If

                Case AlertItem.EnumAlertTarget.Text_Message

            End Select
            ' Called with True for every target, including Text_Message, where this method sends
            ' nothing.
            registerAlertActivations(a, True)

        End Sub

        Private Function run_Alerts() As Boolean
            Dim haveScripts As Boolean = False
            ' ToList takes a snapshot of the filtered items before any alert is processed; every
            ' item must be an AlertItem or DirectCast throws.
            Items.Where(Function(s) DirectCast(s, AlertItem).CanSendAlert).ToList.ForEach(Sub(a As AlertItem)
                                                                                              If ProcessAlert(a) Then
                                                                                                  Alert(a) : haveScripts = True
                                                                                              End If
                                                                                          End Sub)
            Return haveScripts
        End Function


        Private Function ProcessAlert(ByVal A As AlertItem) As Boolean

            Return ProcessAlert(A, AddInDataApplication.EnumDataSourceRoute.LIVE)

        End Function

        ''' <summary>
        ''' An alert with no market conditions gets the Boolean default False and is never sent.
        ''' Otherwise the Valid flag of a direct condition check on route B decides.
        ''' </summary>
        Private Function ProcessAlert(ByVal A As AlertItem, ByVal B As AddInDataApplication.EnumDataSourceRoute) As Boolean
            If A.MarketConditions.HasConditions Then
                Return Master.Applications.Conditions.GetConditionStatusDirect(A.MarketConditions, Nothing, B, New MarketConditonRequestArgument({A.MarketConditions}, Nothing, B, Nothing, A.ItemGUID)).Valid
            End If
        End Function


        Friend Overrides Function ProcessBackGroundService() As DataContainers.DataRouter
            Dim sc As New DataContainers.DataRouter(DataContainers.DataPoolManager.EnumServicesSubTypes.NDR_Alerts_Processing, Nothing, DataContainers.DataRouter.EnumDataRouterType.System_Processor)

            ' Items are saved here only when at least one alert fired in this pass.
            If run_Alerts() Then SaveItems()

            Return sc
        End Function

        Friend Overrides Sub ProcessForegroundServices()
            ' The flag is cleared before the work starts, so a flag set again by a background pass
            ' during this run stays set for the next call.
            If HasPendingForegroundServiceTask Then
                HasPendingForegroundServiceTask = False
                RemoveAllByMarkedForRemoval()
                Dim t As Boolean = False
                Try
                    ' t is read before SyncStatus, so it records whether any item needed an
                    ' update. An exception ends the loop silently and leaves later items unsynced.
                    Items.ToList.ForEach(Sub(i As AlertItem)
                                             If i.RequiresStatusUpdate Then t = True
                                             i.SyncStatus()
                                         End Sub)
                Catch : End Try

                If t Then RaiseEvent AfterItemsSynced()

            End If
        End Sub
        ''' <summary>
        ''' B is the delivery result. A Nothing alert, a False result or a one-time alert returns
        ''' before any timestamp, action or save. A Delete_Alert item is only marked here and leaves
        ''' Items on the next ProcessForegroundServices.
        ''' </summary>
        Private Sub registerAlertActivations(ByVal A As AlertItem, ByVal B As Boolean)
            If [A] Is Nothing Then Return

            If Not B Then Return

            If A.IsOneTimeAlert Then Return

            A.TimeStampLastUpdated()

            Select Case [A].CompletionAction
                Case AlertItem.EnumAlertCompletionAction.Delete_Alert
                    A.MarkForRemoval()

                Case AlertItem.EnumAlertCompletionAction.DeActivate
                    A.TakeOfflineQuietly()

                Case AlertItem.EnumAlertCompletionAction.Re_Activate
                    A.BringOnlineQuitely()
            End Select
            HasPendingForegroundServiceTask = True
            SaveItems()
        End Sub
        ''' <summary>
        ''' Key is the alert's item GUID. If the lookup yields Nothing, the guard in
        ''' registerAlertActivations ends the call.
        ''' </summary>
        Friend Sub SendTextMessageCompleted(ByVal sender As Object, ByVal e As TradeDeskWS.SendTextMessageCompletedEventArgs, ByVal Key As String)
            Me.registerAlertActivations(GetByGUID(Key), e.Result)
        End Sub
    End Class
End Namespace
