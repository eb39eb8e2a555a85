Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Chronos.EStockCard.ClsLibraryEStockCardService
Imports Xunit

Public Class AlertMailTests
    ''' <summary>
    ''' Delivered messages are read back as files from this folder, under ESTOCK_RUN when it is set
    ''' and /tmp/estock-standins otherwise.
    ''' </summary>
    Private Shared ReadOnly MailDir As String = Path.Combine(If(Environment.GetEnvironmentVariable("ESTOCK_RUN"), "/tmp/estock-standins"), "mail", "new")

    ''' <summary>Pending alerts of company 1 (alert 1, ann) and company 2 (alert 2, bob), mailed through port.</summary>
    Private Function Setup(ByVal port As Integer) As clsAlertScanner
        Dim scanner As New clsAlertScanner()
        ' Old messages are deleted so that Mails counts only what the current test sends.
        If Directory.Exists(MailDir) Then Array.ForEach(Directory.GetFiles(MailDir), AddressOf File.Delete)
        Clear("alert_configuration", "company_profile", "alert_user_email")
        Clear(TriggerTables)
        ' The password is stored as the scanner's own EncryptRSA output rather than as plain text.
        Exec("insert into alert_configuration (smtp, port_no, email_address, email_displayname, email_subject, user_name, password) values ('127.0.0.1', @p0, 'alerts@estock.test', 'Stock Alerts', 'Daily Alerts', 'alerts', @p1)", port, scanner.EncryptRSA("pw"))
        Exec("insert into company_profile (id, company_name) values (1, 'Acme'), (2, 'Beta')")
        Exec("insert into alert_user_email (alert_id, company_id, email) values (1, 1, 'ann@acme.test'), (2, 2, 'bob@beta.test')")
        Dim now As Date = Date.Now
        ' Alert 1 is company 1 and ann, alert 2 is company 2 and bob, so ann's events are INVA and
        ' SLA and bob's are INVB and RSB: four unsent rows in all.
        Exec("insert into alert_trigger_msg_inventory (alert_id, event_code, event_desc, item_code, trigger_datetime, company_id) values (1, 'E001', 'max', 'INVA', @p0, 1), (2, 'E002', 'reorder', 'INVB', @p0, 2)", now)
        Exec("insert into alert_trigger_msg_shelf_life (alert_id, event_code, event_desc, item_code, expiry_date, trigger_datetime, company_id) values (1, 'E005', 'expired', 'SLA', @p0, @p0, 1)", now)
        Exec("insert into alert_trigger_msg_reserve (alert_id, event_code, event_desc, item_code, reserve_date, trigger_datetime, company_id) values (2, 'E006', 'locked', 'RSB', @p0, @p0, 2)", now)
        Return scanner
    End Function

    Private Shared Function Mails() As String()
        If Not Directory.Exists(MailDir) Then Return New String() {}
        ' Quoted-printable soft line breaks (a trailing "=") are removed so that text wrapped by
        ' the encoder still matches Contains.
        Return Directory.GetFiles(MailDir).Select(Function(f) File.ReadAllText(f).Replace("=" & vbCrLf, "").Replace("=" & vbLf, "")).ToArray()
    End Function

    Private Shared Function Unsent() As Integer
        ' Counts rows still marked email_sent = 0 across every trigger table.
        Return TriggerTables.Sum(Function(table) Query("select id from " & table & " where email_sent = 0").Rows.Count)
    End Function

    <Fact>
    Public Sub SendsOneDigestPerRecipientAndMarksItSent()
        Dim alerts As clsAlertScanner = Setup(2525)
        Assert.True(alerts.SendAlertMsgToMailBox())
        Dim sent As String() = Mails()
        Assert.Equal(2, sent.Length)
        Dim ann As String = sent.Single(Function(m) m.Contains("To: ann@acme.test"))
        Dim bob As String = sent.Single(Function(m) m.Contains("To: bob@beta.test"))
        For Each mail As String In sent
            Assert.Contains("Subject: Daily Alerts", mail)
            Assert.Contains("Stock Alerts", mail)
        Next
        Assert.Contains("Item Inventory", ann) : Assert.Contains("INVA", ann) : Assert.Contains("Item Shelf Life", ann) : Assert.Contains("SLA", ann)
        Assert.DoesNotContain("INVB", ann) : Assert.DoesNotContain("Item Locked", ann)
        Assert.Contains("INVB", bob) : Assert.Contains("Item Locked", bob) : Assert.Contains("RSB", bob)
        Assert.DoesNotContain("INVA", bob) : Assert.DoesNotContain("SLA", bob)
        ' All four rows are marked sent after one successful send.
        Assert.Equal(0, Unsent())
        ' Nothing is left unsent, so a second send adds no message and the count stays 2.
        alerts.SendAlertMsgToMailBox()
        Assert.Equal(2, Mails().Length)
    End Sub

    <Fact>
    Public Sub SendsNothingWithoutConfigurationOrServer()
        Dim scanner As clsAlertScanner = Setup(2525)
        ' With no configuration row there is nothing to send through, so the call returns false
        ' and no mail appears.
        Clear("alert_configuration")
        Assert.False(scanner.SendAlertMsgToMailBox())
        Assert.Empty(Mails())

        ' The port is taken free and then closed, so nothing accepts on it; the send fails and all
        ' 4 rows stay unsent.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        scanner = Setup(port)
        Assert.False(scanner.SendAlertMsgToMailBox())
        Assert.Equal(4, Unsent())
    End Sub
End Class
