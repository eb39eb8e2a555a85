Imports System.Data.SqlClient
Imports System.IO
Imports Chronos.EStockCard.ClsLibraryEStockCardService
Imports Microsoft.Win32
Imports Xunit
Imports Status = Chronos.EStockCard.ClsLibraryEStockCardService.clsEStockScheduler.MaintenanceTaskStatus

Public Class SchedulerTests
    Private Shared Function ColumnExists(ByVal table As String, ByVal column As String) As Boolean
        ' Matches on table and column name only, in any schema.
        Return Query("select column_name from information_schema.columns where table_name = @p0 and column_name = @p1", table, column).Rows.Count > 0
    End Function

    ''' <summary>A chronos_system row for company 1 that backs up by plan into a new folder.</summary>
    Public Shared Function NewSystemRow(ByVal plan As String) As String
        ' A GUID in "N" format gives each call a unique folder name; the folder itself is not
        ' created here.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "estock-backup-" & Guid.NewGuid().ToString("N"))
        ' Clearing first leaves exactly one chronos_system row, which is the one the scheduler
        ' reads.
        Clear("chronos_system")
        Exec("insert into chronos_system (company_id, data_backup_interval, data_backup_dir) values (1, @p0, @p1)", plan, folder)
        Return folder
    End Function

    <Fact>
    Public Sub BackupBookkeepingRenamesColumnsOnFirstRun()
        ' Back to the schema as shipped, in case an earlier run renamed the columns.
        For Each table As String In {"chronos_system", "predef_chronos_system"}
            For Each names As String() In {New String() {"backup_time", "data_archive_time"}, New String() {"last_backup_time", "total_run_time"}}
                ' sp_rename takes 'table.column' and the new name. This turns backup_time back
                ' into data_archive_time and last_backup_time into total_run_time, so the
                ' scheduler's rename is exercised on every run.
                If ColumnExists(table, names(0)) Then Exec("EXEC sp_rename @p0, @p1, 'COLUMN'", table & "." & names(0), names(1))
            Next
        Next
        Clear("predef_chronos_system")
        Exec("insert into predef_chronos_system (total_run_time) values (null)")
        NewSystemRow("Plan3")
        Dim scheduler As New clsEStockScheduler()

        ' With this setup, the scheduler is expected to return this fixed moment.
        Assert.Equal(New Date(2010, 1, 1, 12, 0, 0), scheduler.GetScanDateTime())
        ' Because of the column checks that follow, the columns must already carry their new names
        ' in both tables once the scheduler's first calls are done.
        Assert.False(scheduler.IsTodayBackupDone())
        For Each table As String In {"chronos_system", "predef_chronos_system"}
            Assert.True(ColumnExists(table, "backup_time") AndAlso ColumnExists(table, "last_backup_time"))
            Assert.False(ColumnExists(table, "data_archive_time") OrElse ColumnExists(table, "total_run_time"))
        Next
        Assert.False(scheduler.IsTodayBackupDone())
        Exec("update chronos_system set last_backup_time = @p0", Date.Now.AddDays(-1))
        ' A backup stamped yesterday still counts as not done today.
        Assert.False(scheduler.IsTodayBackupDone())
        ' UpdateLastBackupTime stamps the row with the current time, which makes the next check
        ' true.
        Assert.True(scheduler.UpdateLastBackupTime())
        Assert.True(scheduler.IsTodayBackupDone())
        ' IsColumnExists is handed a connection that has not been opened.
        Assert.True(scheduler.IsColumnExists(New SqlConnection(ConnectionString), "chronos_system", "last_backup_time"))
        Assert.False(scheduler.IsColumnExists(New SqlConnection(ConnectionString), "chronos_system", "no_such_column"))
    End Sub

    ''' <summary>Bands A (0-50), B (51-80), C (81-100) per company and type; company 2's items are ranked A2, B2, C2. Item X comes in two units.</summary>
    Public Shared Sub SetUpRanks()
        Clear("company_profile", "hit_rank", "item_hit_rank", "location_hit_rank", "item_hitrank_perloc")
        Exec("insert into company_profile (id, company_name) values (1, 'Acme'), (2, 'Beta')")
        ' Each entry holds a type, a company and a rank suffix. @p0 and @p1 are reused across the
        ' three value tuples, giving nine hit_rank rows in all.
        For Each band As Object() In {New Object() {"Item", 1, ""}, New Object() {"Item", 2, "2"}, New Object() {"Location", 1, ""}}
            Exec("insert into hit_rank (type, company_id, value_frm, value_to, rank_desc) values (@p0, @p1, 0, 50, @p2), (@p0, @p1, 51, 80, @p3), (@p0, @p1, 81, 100, @p4)",
                 band(0), band(1), "A" & band(2), "B" & band(2), "C" & band(2))
        Next
        For Each company As Integer In {1, 2}
            ' 'Y''Q' stores Y'Q, so item codes containing quotes are covered. The hits 50, 30 and
            ' 20 sum to 100 for each company.
            Exec("insert into item_hit_rank (item_code, item_uom, hit, company_id) values ('X', 'PCS', 50, @p0), ('Y''Q', 'PCS', 30, @p0), ('X', 'BOX', 20, @p0)", company)
        Next
        Exec("insert into location_hit_rank (lct_code, hit) values ('L1', 50), ('L''2', 30), ('L3', 20)")
        ' The per-location hits for company 1 sum to 100: 50, 30, 15 and 5.
        Exec("insert into item_hitrank_perloc (item_code, item_uom, lct_code, hit, company_id) values ('X', 'PCS', 'L1', 50, 1), ('Y''Q', 'PCS', 'L1', 30, 1), ('X', 'PCS', 'L3', 15, 1), ('X', 'BOX', 'L1', 5, 1)")
    End Sub

    ''' <summary>The ranks that SetUpRanks' hits and bands give.</summary>
    Public Shared Sub AssertRanked()
        ' Hits sorted in descending order give running totals that fall into the bands. For
        ' company 1, X PCS 50 gives 50 and A, Y'Q 30 gives 80 and B, and X BOX 20 gives 100 and C.
        ' Company 2 gets the same ranks with its own suffixed bands.
        Assert.Equal({"1 X BOX C", "1 X PCS A", "1 Y'Q PCS B", "2 X BOX C2", "2 X PCS A2", "2 Y'Q PCS B2"}, Ranks("select company_id, item_code, item_uom, rank_desc from item_hit_rank"))
        ' location_hit_rank has no company column, and the expected ranks match the Location
        ' bands: L1 at 50 is A, L'2 at 80 is B, L3 at 100 is C.
        Assert.Equal({"L'2 B", "L1 A", "L3 C"}, Ranks("select lct_code, rank_desc from location_hit_rank"))
        ' The running totals are 50 (A), 80 (B), 95 (C) and 100 (C).
        Assert.Equal({"X BOX L1 C", "X PCS L1 A", "X PCS L3 C", "Y'Q PCS L1 B"}, Ranks("select item_code, item_uom, lct_code, rank_desc from item_hitrank_perloc"))
    End Sub

    Private Shared Function Ranks(ByVal sql As String) As String()
        ' Joins each row's columns with spaces and sorts them ordinally, so the comparison ignores
        ' row order. The apostrophe sorts before digits, which puts L'2 ahead of L1.
        Return Query(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub RankingsFollowTheBandsOfEachType()
        SetUpRanks()
        Dim scheduler As New clsEStockScheduler()
        Assert.Equal(Status.Success, scheduler.UpdateItemHitRankTable())
        Assert.Equal(Status.Success, scheduler.UpdateLocationHitRankTable())
        Assert.Equal(Status.Success, scheduler.UpdateItemHitRankPerLocTable())

        AssertRanked()
        ' Each update must leave its work-space table empty.
        For Each table As String In {"work_space_item_hit_rank", "work_space_location_hit_rank", "work_space_item_hitrank_perloc"}
            Assert.Equal(0, Query("select * from " & table).Rows.Count)
        Next

        ' While the running total stays at 0, a location is ranked Z.
        Exec("update location_hit_rank set hit = 0")
        Assert.Equal(Status.Success, scheduler.UpdateLocationHitRankTable())
        ' Zero hits keep the running total at 0 for every location.
        Assert.Equal({"L'2 Z", "L1 Z", "L3 Z"}, Ranks("select lct_code, rank_desc from location_hit_rank"))
    End Sub

    <Fact>
    Public Sub StepsWaitForTheSqlServerService()
        ' The service key is opened for writing, so the test needs rights to change HKLM.
        Using service As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\MSSQL$ESTOCKCARD3", True)
            Dim pid As Object = service.GetValue("ProcessId")
            Try
                ' The test expects a ProcessId of Integer.MaxValue to make both the single step
                ' and the full run report that the service is not up yet.
                service.SetValue("ProcessId", Integer.MaxValue, RegistryValueKind.DWord)
                Assert.Equal(Status.SqlServiceNotUpYet, New clsEStockScheduler().UpdateItemHitRankTable())
                Assert.Equal(Status.SqlServiceNotUpYet, New clsEStockScheduler().ExecuteAllMaintenanceTask(String.Empty))
            Finally
                ' Finally puts the original ProcessId back even if an assertion fails.
                service.SetValue("ProcessId", pid, RegistryValueKind.DWord)
            End Try
        End Using
        Dim unknown As New clsEStockScheduler()
        ' g_SQLServerServiceName is a public field; a name that matches no service must give
        ' SqlServiceNotFound.
        unknown.g_SQLServerServiceName = "SQL Server (NOSUCH)"
        Assert.Equal(Status.SqlServiceNotFound, unknown.UpdateLocationHitRankTable())
    End Sub

    <Fact>
    Public Sub HistoryArchiveCatchesUpMissedDaysOnce()
        ' Each pair is an archive table and the source table it is filled from.
        Dim targets As String()() = {New String() {"inventory_hist", "inventory"}, New String() {"inventory_detail_hist", "inventory_detail"},
            New String() {"item_hit_rank_archive", "item_hit_rank"}, New String() {"item_hitrank_perloc_archive", "item_hitrank_perloc"},
            New String() {"label_format_archive", "label_format"}, New String() {"location_hit_rank_archive", "location_hit_rank"}}
        ' The last archive is three days back at 10:00, so two whole days were missed.
        Dim lastArchive As Date = Date.Today.AddDays(-3).AddHours(10)
        Clear("company_profile", "hit_rank")
        For Each target As String() In targets
            Clear(target(0), target(1))
        Next
        Exec("insert into inventory (idx, item_code, actual_qty, company_id) values (1, 'A', 5, 1), (2, 'B', 7, 1)")
        Exec("insert into inventory_detail (idx, item_code, actual_qty, company_id) values (1, 'A', 5, 1)")
        Exec("insert into item_hit_rank (item_code, hit, company_id) values ('A', 0, 1)")
        Exec("insert into item_hitrank_perloc (item_code, lct_code, hit, company_id) values ('A', 'L1', 0, 1)")
        Exec("insert into label_format (label_id, label_name, company_id) values (1, 'label', 1)")
        Exec("insert into location_hit_rank (lct_code, hit) values ('L1', 0)")
        For Each target As String() In targets
            ' Seeds one archive row at the last archive time in each table, which is the -3 entry
            ' expected below.
            Exec("insert into " & target(0) & " (log_date) values (@p0)", lastArchive)
        Next
        NewSystemRow("Plan3")
        Exec("update chronos_system set last_data_archive_time = @p0", lastArchive)

        ' A second run on the same day must add nothing, proving the catch-up happens only once.
        For run As Integer = 1 To 2
            Assert.Equal(Status.Success, New clsEStockScheduler().ExecuteAllMaintenanceTask(String.Empty))
            For Each target As String() In targets
                Dim sourceRows As Integer = Query("select * from " & target(1)).Rows.Count
                ' Converts each log_date into a day offset from today and sorts the offsets.
                Dim days As Integer() = Query("select log_date from " & target(0)).Rows.Cast(Of DataRow).Select(Function(r) CInt((CDate(r(0)).Date - Date.Today).TotalDays)).OrderBy(Function(d) d).ToArray()
                ' Each missed day adds one row, and today adds one row per source row. For
                ' example, inventory with two rows must give -3, -2, -1, 0, 0 after both runs.
                Assert.Equal(New Integer() {-3, -2, -1}.Concat(Enumerable.Repeat(0, sourceRows)), days)
            Next
            ' The last archive time must have moved to today.
            Assert.Equal(Date.Today, CDate(Query("select last_data_archive_time from chronos_system").Rows(0)(0)).Date)
        Next
    End Sub
End Class
