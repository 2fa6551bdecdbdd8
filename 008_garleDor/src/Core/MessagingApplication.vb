' Sends mail and relays messaging events, reading SMTP settings and default addresses from
' Master.Applications.Config.Email. Direct sends build a MailMessage, split recipients on commas
' or semicolons, and deliver through a fresh SmtpClient from the Email property. They report
' failure either as False with text in Errors or as a BasicResponse. Queued sends collect messages
' in MessageQue, and SendQueuedEmail hands them out two at a time through the OnSendEmail event.
' The key stored with each queued message lets SendTextMessageCompleted route the completion back
' to Alerts, and trading reports build HTML per account and go out through SendEmail.
Imports garleDor.Interfaces

Namespace Core
<Serializable>
Public NotInheritable Class MessagingApplication
    Inherits BaseApplication : Implements IAddInMessagingInterface
    Public Enum EnumReturnRoute
        None
        Alerts
    End Enum

    Public Sub New(m As MasterApplication)
        MyBase.New(m)
        ' Field initializers run right after MyBase.New, so this GUID-based address replaces the
        ' value given at the field's declaration.
        SystemEmail = String.Format("AlertNoReply_{0}@tradingdesk.example", System.Guid.NewGuid.ToString)

    End Sub

    Dim SystemEmail As String = "Admin@tradingdesk.example"

    Private MessageQue As List(Of Abstracts.Message) = New List(Of Abstracts.Message)
    ''' <summary>
    ''' Time of the last batch; starting at Date.MinValue lets the very first call pass the
    ''' throttle.
    ''' </summary>
    Dim TStamp As Date = Date.MinValue
    ''' <summary>
    ''' True once more than five seconds have passed since TStamp; a batch stamped at 10:00:00 lets
    ''' the next one go on the first call after 10:00:05.
    ''' </summary>
    Private Function ItsTimetoSent()

        Return If(TStamp.AddSeconds(5) < Now, True, False)
    End Function

    ''' <summary>
    ''' Does nothing when the queue is empty or a batch went out within five seconds. Otherwise it
    ''' stamps the time and hands at most two messages to OnSendEmail handlers, which do the actual
    ''' delivery. A longer queue needs repeated calls: five messages take three batches.
    ''' </summary>
    Friend Sub SendQueuedEmail()
        If MessageQue.Count = 0 OrElse Not ItsTimetoSent() Then Exit Sub

        TStamp = Now
        ' Take(2).ToList snapshots the first two items, so removing index 0 inside the loop
        ' removes exactly those items in order without disturbing the enumeration.
        MessageQue.Take(2).ToList.ForEach(
            Sub(m)
                MessageQue.RemoveAt(0)
                RaiseEvent OnSendEmail(m.Subject, m.Body, m.From, m.To, m.Key)
            End Sub)
    End Sub

    Public Event OnSendMessageToServer(e As Webservices.EventDataType)
    Public Event OnAlertActivity(ByVal e As Abstracts.ActivityEvent.EnumActivityEventType)
    Public Event OnAlertActivityWithExtendedMessage(ByVal e As Abstracts.ActivityEvent.EnumActivityEventType, ByVal v As Interfaces.ISupportExtendedVoiceMessage)

    ''' <summary>
    ''' Plain-text send that does not go through Send. It appends to Errors without clearing it
    ''' first, and any failure, from a bad address to the SMTP call, returns False.
    ''' </summary>
    Public Function SendTextMessage(Message As String, Subject As String, ByVal ToEmail As String, ByVal FromEmail As String) As Boolean

        Try
            Dim _message = New Net.Mail.MailMessage()
            With _message
                .Body = Message
                .Subject = Subject
                .From = New Net.Mail.MailAddress(FromEmail)
                ' Commas and semicolons both work as separators; empty pieces, such as those left
                ' by a trailing separator, are skipped.
                ToEmail = ToEmail.Replace(",", ";")
                If ToEmail.Contains(";") Then
                    For Each _To In ToEmail.Split(";")
                        If Not String.IsNullOrWhiteSpace(_To) Then .To.Add(_To)
                    Next
                Else
                    .To.Add(ToEmail)
                End If
                .IsBodyHtml = False
            End With

            ' Email builds a new client on every read, so Using disposes only this send's client.
            Using _client = Email
                _client.Send(_message)
            End Using
            Return True
        Catch ex As Exception
            Errors.Add("Could not send message. Please check email address.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates and configures a new SmtpClient from the config on each access, and the caller
    ''' disposes it. _Email keeps only the latest instance.
    ''' </summary>
    Public ReadOnly Property Email As System.Net.Mail.SmtpClient
        Get
            _Email = New Net.Mail.SmtpClient()
            Dim _message = New Net.Mail.MailMessage()

            Dim cred As System.Net.NetworkCredential = New Net.NetworkCredential(Master.Applications.Config.Email.UserName, Master.Applications.Config.Email.Password)
            With _Email
                .Host = Master.Applications.Config.Email.SMTP_Server
                .Credentials = cred
                .Port = Master.Applications.Config.Email.Port
                .EnableSsl = Master.Applications.Config.Email.EnableSsl
            End With
            Return _Email
        End Get
    End Property

    Dim _Email As System.Net.Mail.SmtpClient

    Public Event OnSendEmail(ByVal Subject As String, ByVal message As String, ByVal Emailfrom As String, ByVal EmailTo As String, ByVal Key As String)

    Friend Function SendEmail(ByVal Subject As String, ByVal message As String, Email_To As String) As Response.BasicResponse
        Return SendEmail(Subject, message, Email_To, False)
    End Function
    ''' <summary>
    ''' Resolves the recipient in order: the argument, then the configured Email_To, then the
    ''' current user's address. The sender in this overload is always the configured Email_From.
    ''' </summary>
    Friend Function SendEmail(ByVal Subject As String, ByVal message As String, Email_To As String, IsHTML As Boolean) As Response.BasicResponse
        If String.IsNullOrEmpty(Email_To) Then Email_To = Master.Applications.Config.Email.Email_To
        If String.IsNullOrEmpty(Email_To) Then Email_To = Master.CurrentUser.EmailAddress
        If Send(Subject, message, Master.Applications.Config.Email.Email_From, Email_To, IsHTML) Then
            Return New Response.BasicResponse
        Else
            ' On failure the response carries whatever Errors holds from Send, plus this generic
            ' line.
            Dim _errors As Abstracts.Errors = Errors
            _errors.Add("Couldn't send mail.")
            Return New Response.BasicResponse(_errors)
        End If
    End Function

    Friend Sub SendEmail(ByVal Subject As String, ByVal message As String)
        Call SendEmail(Subject, message, Nothing)
    End Sub

    ''' <summary>
    ''' Queues the message instead of sending it. The key joins the route's numeric value and the
    ''' state, so route Alerts with state "A7" gives "1_A7", which SendTextMessageCompleted later
    ''' splits apart.
    ''' </summary>
    Friend Sub SendEmail(ByVal Subject As String, ByVal message As String, ByVal Emailfrom As String, ByVal EmailTo As String, ByVal e As EnumReturnRoute, ByVal State As String)

        Dim _StateKey As String = CInt(e) & "_" & State

        Dim m As New Abstracts.Message With {
            .Key = _StateKey,
            .To = EmailTo,
            .From = Emailfrom,
            .Body = message,
            .Subject = Subject
            }
        MessageQue.Add(m)
    End Sub

    Friend Sub Tweet(ByVal m As Abstracts.TwitterMessage)


    End Sub

    ''' <summary>
    ''' Sends a queued Message immediately as plain text, bypassing the queue and its throttle.
    ''' </summary>
    Private Sub Sendmail(ByVal A As Abstracts.Message)
        SendText(A.Subject, A.Body, A.From, A.To)
    End Sub

    ''' <summary>
    ''' The first segment of UserState picks the route; only Alerts is handled, and any other value
    ''' is ignored. Only the segment after the first underscore is forwarded, so a key "1_x_y"
    ''' passes "x" to Alerts.
    ''' </summary>
    Friend Sub SendTextMessageCompleted(sender As Object, e As TradeDeskWS.SendTextMessageCompletedEventArgs)


        Dim _returnRoute = CInt(e.UserState.split("_")(0))
        Select Case CType(_returnRoute, EnumReturnRoute)
            Case EnumReturnRoute.Alerts
                Dim _alertKey As String = e.UserState.split("_")(1)
                Master.Applications.Alerts.SendTextMessageCompleted(sender, e, _alertKey)
        End Select

    End Sub

#Region "Email Sending"

    Public Function SendBrandedEmail(ByVal Subject As String, ByVal message As String, FromEmail As String, ToEmail As String) As Boolean
        Dim m As Net.Mail.MailMessage = New Net.Mail.MailMessage

        With m
            .Body = message
            .Subject = Subject
            .From = New Net.Mail.MailAddress(FromEmail)
            ToEmail = ToEmail.Replace(",", ";")
            If ToEmail.Contains(";") Then
                For Each _To In ToEmail.Split(";")
                    If Not String.IsNullOrWhiteSpace(_To) Then .To.Add(_To)
                Next
            Else
                .To.Add(ToEmail)
            End If
            .IsBodyHtml = True
        End With

        Return SendBrandedEmail(m)
    End Function

    ''' <summary>
    ''' The body replaces xbodyx first, then every xbasex in the result, including any inside the
    ''' body, becomes the host plus the order-permission page path.
    ''' </summary>
    Public Function SendBrandedEmail(ByVal m As Net.Mail.MailMessage) As Boolean
        Dim emailTemplate As String = Tools.ToolSet.LoadLocalStringResource("/;component/Resources/EmailTemplate/GarleDor_Template.html")

        With m
            .Body = emailTemplate.Replace("xbodyx", m.Body)
            .Body = m.Body.Replace("xbasex", Master.GetHost() & "/ws/OrderPermissions/OrderPermission.aspx")
            .IsBodyHtml = True
        End With

        Return Send(m)
    End Function

    ''' <summary>
    ''' Clears Errors on entry, so after a failure Errors holds only this send's reason.
    ''' </summary>
    Public Function Send(ByVal m As Net.Mail.MailMessage) As Boolean

        Errors.Clear()
        Try
            Using _client = Email
                _client.Send(m)
            End Using
            Return True
        Catch ex As Exception
            Errors.Add("Could not send message. Please check email address and or email settings.")
            Return False
        End Try
    End Function

    Public Function Send(ByVal Subject As String, ByVal message As String, FromEmail As String, ToEmail As String, ByVal IsHTML As Boolean) As Boolean
        Try
            Dim m As Net.Mail.MailMessage = New Net.Mail.MailMessage

            With m
                .Body = message
                .Subject = Subject
                .From = New Net.Mail.MailAddress(FromEmail)
                ToEmail = ToEmail.Replace(",", ";")
                If ToEmail.Contains(";") Then
                    For Each _To In ToEmail.Split(";")
                        If Not String.IsNullOrWhiteSpace(_To) Then .To.Add(_To)
                    Next
                Else
                    .To.Add(ToEmail)
                End If
                .IsBodyHtml = IsHTML
            End With

            ' Send(m) handles failures of the send itself. The outer Catch covers address errors
            ' while the message is built, and it records the reason in Errors and returns False.
            Return Send(m)
        Catch ex As Exception
            ' Clears older entries so only the reason from building the message remains.
            Errors.Clear()
            Errors.Add("Could not send message. Please check email address. " & ex.Message)
            Return False

        End Try
    End Function

    Public Function SendText(ByVal Subject As String, ByVal message As String, FromEmail As String, ToEmail As String) As Boolean
        Return Send(Subject, message, FromEmail, ToEmail, False)
    End Function

#End Region

#Region "Messaging"

    Public Sub SendMessageToServer(e As Webservices.EventDataType)
        RaiseEvent OnSendMessageToServer(e)
    End Sub

    ''' <summary>
    ''' Wraps plain text in an EventDataType stamped with the session ID as ClientName before
    ''' raising it.
    ''' </summary>
    Public Sub SendMessageToServer(ByVal e As String)
        Dim _event As New Webservices.EventDataType With {
            .ClientName = Master.SessionID,
            .EventMessage = e
            }

        SendMessageToServer(_event)
    End Sub

    ''' <summary>
    ''' Exceptions from handlers are swallowed. Because RaiseEvent stops at the first handler that
    ''' throws, later subscribers are then skipped silently; the overload below behaves the same
    ''' way.
    ''' </summary>
    Public Sub AlertActivity(ByVal e As Abstracts.ActivityEvent.EnumActivityEventType)
        Try
            RaiseEvent OnAlertActivity(e)
        Catch
        End Try
    End Sub

    Public Sub AlertActivity(ByVal e As Abstracts.ActivityEvent.EnumActivityEventType, v As ISupportExtendedVoiceMessage)
        Try
            RaiseEvent OnAlertActivityWithExtendedMessage(e, v)
        Catch
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' An empty Email_To_Address falls through to the configured address and then to the current
    ''' user's address.
    ''' </summary>
    Public Sub SendNotification(e As Addin.NotificationOutputItem)
        SendEmail("garleDor : Notification : ", e.Message, e.Email_To_Address)
    End Sub

    ''' <summary>
    ''' Only the Email target is served, and it is sent as HTML. Any other target returns an error
    ''' response without sending.
    ''' </summary>
    Public Function SendReport(e As Arguments.DataReportArgument) As Response.BasicResponse Implements IAddInMessagingInterface.SendReport
        Select Case e.Targets

            Case Arguments.DataReportArgument.EnumTargets.Email
                Return SendEmail("garleDor : " & e.Subject, e.ToMessage, e.EmailAddress.Address, True)
            Case Else
                Return New Response.BasicResponse(New Exception("Data report Argument target Not set"))
        End Select

    End Function

    ''' <summary>
    ''' On failure the response gets a new Errors object built from the current entries, plus a
    ''' generic line; exceptions thrown while sending become the response itself.
    ''' </summary>
    Public Function SendEmail(e As Net.Mail.MailMessage) As Response.BasicResponse
        Try
            If Send(e) Then
                Return New Response.BasicResponse
            Else
                Dim _errors As New Abstracts.Errors()
                _errors.Add(CType(Errors, List(Of Abstracts.ErrorsItems)))
                _errors.Add("Can't send email")
                Return New Response.BasicResponse(_errors)
            End If
        Catch ex As Exception
            Return New Response.BasicResponse(ex)
        End Try
    End Function

    ''' <summary>
    ''' A missing request becomes a default one. With no accounts given, every account that has at
    ''' least one Filled order in its pooled order list is reported. Each account yields an HTML
    ''' block followed by a break and a horizontal rule.
    ''' </summary>
    Public Function SendSimpleTradingReport(e As Arguments.TradingReportRequest) As Response.BasicResponse

        If e Is Nothing Then e = New Arguments.TradingReportRequest
        If e.Accounts Is Nothing OrElse e.Accounts.Any = False Then
            e.Accounts = (Master.Applications.Account.GetAccounts.Where(Function(a) Master.DataManager.PoolOfOrderList(a.accountID).Items.Any(Function(o As Abstracts.OrderList) o.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled))).Select(Function(d) d.accountID).ToList
        End If

        Dim sb As New Text.StringBuilder

        e.Accounts.ForEach(
            Sub(i)
                sb.AppendLine(Me.GetPositionText(i))
                sb.AppendLine("<BR>")
                sb.AppendLine("<hr>")
            End Sub)

        ' Recipients are joined with semicolons for Send's splitting. With none, Nothing lets
        ' SendEmail fall back to the configured or user address.
        Dim _emailTo As String = Nothing
        If e IsNot Nothing AndAlso e.MailAddresses.Any Then
            _emailTo = String.Join(";", e.MailAddresses.Select(Function(mm) mm.Address).ToArray)
        End If

        Return SendEmail("garleDor : " & e.Subject, sb.ToString, _emailTo, True)

    End Function

    ''' <summary>
    ''' Builds one account's HTML block with the intraday market value as P/L and each position's
    ''' quantity and unrealized gain. It adds counts of cancelled, filled entry and filled exit
    ''' orders and the total filled quantity; filled orders of 100 and 50 show Total Quantity : 150.
    ''' </summary>
    Private Function GetPositionText(A As String) As String

        Dim S As New Text.StringBuilder()
        S.Append("<font face='verdana'>")
        Try
            Dim _intraday = Master.Applications.Order.GetIntradayDetail(A)
            Dim _AccountPositions = Master.Applications.Order.GetAccountPositionsPerAccountID(A)


            S.AppendFormat("Account : {0}", A)
            S.AppendLine("<BR>")

            S.AppendFormat("P/L : {0}", FormatCurrency(_intraday.IntradayMarketValue, 2))
            S.AppendLine("<BR>")

            If _AccountPositions.Any Then
                _AccountPositions.ForEach(Sub(p)
                                              S.AppendFormat("{0} : {1} QTY : Unrealized Gain {2}", p.symbol, p.qty, FormatCurrency(p.UnrealizedGain, 2))
                                              S.AppendLine("<BR>")
                                          End Sub)
            Else
                S.AppendLine("No Positions")
                S.AppendLine("<BR>")
            End If
            Dim _countOfCanceledOrders = Master.Applications.Order.CountOrderList(A, Function(o) o.IsCancelled)
            Dim _countOfEnteringOrders = Master.Applications.Order.CountOrderList(A, Function(o) o.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled AndAlso o.IsEnteringTrade)
            Dim _countOfExitingOrders = Master.Applications.Order.CountOrderList(A, Function(o) o.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled AndAlso o.IsExitingTrade)

            Dim _qtyOfFilled = Master.Applications.Order.GetOrderList(A).Where(Function(o) o.orderStatus = Abstracts.OrderBase.EnumOrderStatus.Filled).Sum(Function(o) o.filledQuantity)

            S.AppendFormat("Canceled : {0}", _countOfCanceledOrders)
            S.AppendLine("<BR>")

            S.AppendFormat("Entry Trades : {0}", _countOfEnteringOrders)
            S.AppendLine("<BR>")

            S.AppendFormat("Exiting Trades : {0}", _countOfExitingOrders)
            S.AppendLine("<BR>")

            S.AppendFormat("Total Quantity : {0}", _qtyOfFilled)
            S.AppendLine("<BR>")

        Catch ex As Exception
            ' A failure is written into the block instead of propagating, so one bad account still
            ' lets the report go out; lines already appended stay in place.
            S.AppendLine("ERROR " & ex.Message)
        End Try
        ' Closed outside the Try so the font tag is balanced even after an error.
        S.Append("</font>")

        Return S.ToString
    End Function

End Class

End Namespace
