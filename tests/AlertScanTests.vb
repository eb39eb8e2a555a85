Imports Chronos.EStockCard.ClsLibraryEStockCardService
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test clears and refills shared tables, which is why the assembly attribute above runs the
''' tests one at a time.
''' </summary>
Public Class AlertScanTests

    <Fact>
    Public Sub ReadsScanTimeAndConfiguration()
        Dim scanner As New clsAlertScanner()
        Clear("alert_configuration")
        ' An empty alert_configuration makes ReadEmailConfiguration return false.
        Assert.False(scanner.ReadEmailConfiguration())
        Exec("insert into alert_configuration (scan_time, enable_email_sent, smtp, port_no, email_address, email_displayname, email_subject, user_name, password) values (@p0, 1, 'smtp.test', 25, 'a@b.c', 'Alerts', 'Subject', 'user', @p1)",
             New Date(2026, 12, 16, 7, 30, 0), scanner.EncryptRSA("pw"))
        Assert.Equal(New Date(2026, 12, 16, 7, 30, 0), scanner.GetScanDateTime())
        Assert.Equal("smtp.test", scanner.Get_Alert_Configuration_Info().Tables("alert_configuration").Rows(0)("smtp"))
        Assert.True(scanner.ReadEmailConfiguration())
    End Sub

    <Fact>
    Public Sub ScanInsertsTheEventsThatMeetEachRule()
        Clear("alert_sel_event", "alert_item_filter", "alert_parameter", "item_master", "item_sub", "inventory", "stock", "storage", "stock_reserve", "stock_reserve_detail")
        Clear(TriggerTables)
        ' Alerts 1 to 6 are active for E001 to E006; alert 7 repeats E001 but is inactive, so its
        ' filtered items must add no event.
        For Each e As Object() In New Object()() {New Object() {1, "E001", 1}, New Object() {2, "E002", 1}, New Object() {3, "E003", 1}, New Object() {4, "E004", 1}, New Object() {5, "E005", 1}, New Object() {6, "E006", 1}, New Object() {7, "E001", 0}}
            Exec("insert into alert_sel_event (alert_id, event_code, activate, company_id) values (@p0, @p1, @p2, 1)", e)
        Next
        ' Items 10-13 against max 100, reorder 20, min 10: 150 is over max, 20 at reorder, 5 under min, 50 none.
        For Each item As Object() In New Object()() {New Object() {10, 150.0}, New Object() {11, 20.0}, New Object() {12, 5.0}, New Object() {13, 50.0}}
            Exec("insert into item_master (id, item_code, item_desc, uom) values (@p0, @p1, 'desc', 'PCS')", item(0), "I" & item(0))
            Exec("insert into item_sub (item_id, item_max_level, item_reorder_level, item_min_level) values (@p0, 100, 20, 10)", item(0))
            Exec("insert into inventory (idx, item_id, item_code, uom, actual_qty, company_id) values (@p0, @p0, @p1, 'PCS', @p2, 1)", item(0), "I" & item(0), item(1))
            ' Each item is filtered into alerts 1, 2, 3 and 7: I10 at 150 passes max 100 for E001,
            ' I11 at 20 and I12 at 5 reach reorder 20 for E002, I12 is under min 10 for E003, and
            ' I13 at 50 gives nothing.
            For Each alert As Integer In {1, 2, 3, 7}
                Exec("insert into alert_item_filter (alert_id, item_id, company_id) values (@p0, @p1, 1)", alert, item(0))
            Next
        Next
        ' Shelf life against 30 %: S1 has 10 % left, S2 90 %, S3 was made on its expiry day, S4 is expired, S5 too but with no qty.
        Dim today As Date = Date.Today
        ' Each tuple is serial, produce-day offset, expiry-day offset and qty; S1 produced 90 days
        ' ago with 10 days left keeps 10 of 100 days, under 30 %, while S2 keeps 90 %.
        For Each s As Object() In New Object()() {New Object() {"S1", -90, 10, 5.0}, New Object() {"S2", -10, 90, 5.0}, New Object() {"S3", 0, 0, 5.0}, New Object() {"S4", -30, -1, 5.0}, New Object() {"S5", -30, -1, 0.0}}
            Exec("insert into stock (item_code, item_desc, serial_no, qty, uom, produce_date, expiry_date, company_id) values (@p0, 'desc', @p0, @p1, 'PCS', @p2, @p3, 1)", s(0), s(3), today.AddDays(CInt(s(1))), today.AddDays(CInt(s(2))))
            Exec("insert into storage (serial_no, lct_code) values (@p0, 'L1')", s(0))
            Exec("insert into alert_item_filter (alert_id, item_code, company_id) values (4, @p0, 1)", s(0))
        Next
        ' Parameter1 is the threshold: 30 (percent of shelf life) for alert 4, 7 (days locked) for
        ' alert 6.
        Exec("insert into alert_parameter (alert_id, company_id, parameter1) values (4, 1, 30), (6, 1, 7)")
        ' Locks against 7 days: T1 is 10 days old, T2 2 days; only status 5 counts.
        Exec("insert into stock_reserve (txn_no, create_datetime, company_id) values ('T1', @p0, 1), ('T2', @p1, 1)", today.AddDays(-10), today.AddDays(-2))
        ' Only R1 counts: T1 is older than 7 days and R1 has status 5, R2 has status 4, and T2 is
        ' 2 days old; R1's qty is 10 reserved minus 3 released, 7.
        Exec("insert into stock_reserve_detail (txn_no, item_code, serial_no, reserve_qty, release_qty, uom, lct_code, status_id) values ('T1', 'R1', 'R1', 10, 3, 'PCS', 'L1', 5), ('T1', 'R2', 'R2', 10, 0, 'PCS', 'L1', 4), ('T2', 'R3', 'R3', 10, 0, 'PCS', 'L1', 5)")

        Assert.True(New clsAlertScanner().ScanAlertEvents())

        Dim found As New List(Of String)
        For Each table As String In TriggerTables
            For Each row As DataRow In Query("select event_code, item_code from " & table).Rows
                found.Add(row("event_code") & " " & row("item_code"))
            Next
        Next
        found.Sort()
        ' Sorted so the check does not depend on table or row order; S2, S5, I13 and the alert 7
        ' filter add nothing.
        Assert.Equal({"E001 I10", "E002 I11", "E002 I12", "E003 I12", "E004 S1", "E004 S3", "E005 S4", "E006 R1"}, found)
        ' The shelf-life description carries the 30 % threshold from alert_parameter.
        Assert.Contains("30", CStr(Query("select event_desc from alert_trigger_msg_shelf_life where event_code = 'E004'").Rows(0)(0)))
        Assert.Equal(7.0, Query("select qty from alert_trigger_msg_reserve").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EmailEnabledFollowsConfiguration()
        Dim scanner As New clsAlertScanner()
        Clear("alert_configuration")
        Assert.False(scanner.IsEmailMsgEnable())
        Exec("insert into alert_configuration (enable_email_sent) values (1)")
        Assert.True(scanner.IsEmailMsgEnable())
        Exec("update alert_configuration set enable_email_sent = 0")
        Assert.False(scanner.IsEmailMsgEnable())
    End Sub

    <Fact>
    Public Sub TodayIsScannedOnlyWithTodaysEvents()
        Dim scanner As New clsAlertScanner()
        Clear(TriggerTables)
        Assert.False(scanner.IsTodayEventScanned())
        Exec("insert into alert_trigger_msg_reserve (event_code, trigger_datetime) values ('E006', @p0)", Date.Now.AddDays(-1))
        ' A row from yesterday does not count as today's scan, but one from today in any trigger
        ' table does.
        Assert.False(scanner.IsTodayEventScanned())
        Exec("insert into alert_trigger_msg_shelf_life (event_code, trigger_datetime) values ('E005', @p0)", Date.Now)
        Assert.True(scanner.IsTodayEventScanned())
    End Sub

    <Fact>
    Public Sub SentStatusIsSetOnListedNumericIds()
        Dim scanner As New clsAlertScanner()
        Clear(TriggerTables)
        Dim ids As New List(Of String)
        For Each table As String In TriggerTables
            ' Two rows per table; only the lower id is listed, so the second must stay unsent.
            Exec("insert into " & table & " (event_code) values ('E'), ('E')")
            ids.Add(CStr(Query("select min(id) from " & table).Rows(0)(0)))
        Next
        ' One id list per trigger table, in TriggerTables order; the non-numeric "x" is passed
        ' over and the update still succeeds.
        Assert.True(scanner.UpdateEmailSentStatus(ids(0) & ",x", ids(1), ids(2)))
        For Each table As String In TriggerTables
            Assert.Equal({1, 0}, Query("select email_sent from " & table & " order by id").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        Next
        ' With no ids in any list the update reports false.
        Assert.False(scanner.UpdateEmailSentStatus(Nothing, Nothing, Nothing))
    End Sub
End Class
