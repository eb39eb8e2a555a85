Imports System.Globalization
Imports System.IO
Imports Chronos.EStockCard.ClsLibraryEStockCardService
Imports Microsoft.Win32
Imports Xunit
Imports Status = Chronos.EStockCard.ClsLibraryEStockCardService.clsEStockScheduler.MaintenanceTaskStatus

Public Class BackupTests
    ''' <summary>
    ''' The tests expect the backup copy to be named after today's weekday in the current culture,
    ''' for example eStock_Monday.bak under an English culture, so each weekday has its own file.
    ''' </summary>
    Private Shared ReadOnly TodaysFile As String = "eStock_" & CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(Date.Today.DayOfWeek) & ".bak"

    <Fact>
    Public Sub BackupByPlanLandsInTheBackupFolder()
        ' Maps the ESTOCKCARD3 named instance to its instance id, then reads that instance's
        ' BackupDirectory, which is where the server's own .bak files are checked below.
        Dim instance As String = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL").GetValue("ESTOCKCARD3"))
        Dim serverDir As String = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\" & instance & "\MSSQLServer").GetValue("BackupDirectory"))
        ' NewSystemRow leaves chronos_system with a single Plan1 row for company 1 that points at
        ' a fresh, not yet created temp folder.
        Dim folder As String = SchedulerTests.NewSystemRow("Plan1")
        Dim msg As String = Nothing
        ' A target folder that takes no files fails the copy and leaves the server's file behind ...
        Exec("update chronos_system set data_backup_dir = '/proc'")
        ' DoDataBackup returns a status and fills msg through its ByRef argument; msg is reused
        ' across the calls that follow.
        Assert.Equal(Status.FailedAtBackup, New clsEStockScheduler().DoDataBackup(msg))
        Assert.NotEmpty(msg)
        ' Exactly one .bak must be left in the server folder after the failed copy.
        Assert.Single(Directory.GetFiles(serverDir, "*.bak"))
        ' ... which the next backup replaces.
        Exec("update chronos_system set data_backup_dir = @p0", folder)
        Assert.Equal(Status.Success, New clsEStockScheduler().DoDataBackup(msg))
        ' The backup is read back as text and must contain the chronos_system table definition.
        Assert.Contains("CREATE TABLE public.chronos_system", File.ReadAllText(Path.Combine(folder, TodaysFile)))
        ' After a successful copy, no .bak may remain in the server folder.
        Assert.Empty(Directory.GetFiles(serverDir, "*.bak"))

        folder = SchedulerTests.NewSystemRow("Plan3")
        Assert.Equal(Status.Success, New clsEStockScheduler().DoDataBackup(msg))
        ' Directory.GetFiles throws on a missing folder, so this passes only if the Plan3 backup
        ' reports Success, leaves the folder in place and puts no file in it.
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub NightlyRunBacksUpRanksAndArchives()
        SchedulerTests.SetUpRanks()
        Clear("inventory", "inventory_hist", "item_hit_rank_archive")
        Exec("insert into inventory (idx, item_code, actual_qty, company_id) values (1, 'A', 5, 1)")
        Dim folder As String = SchedulerTests.NewSystemRow("Plan1")
        Dim msg As String = Nothing

        ' One call runs the backup, the rankings and the archive, so each of their results is
        ' asserted afterwards.
        Assert.Equal(Status.Success, New clsEStockScheduler().ExecuteAllMaintenanceTask(msg))

        Assert.True(New FileInfo(Path.Combine(folder, TodaysFile)).Length > 0)
        SchedulerTests.AssertRanked()
        ' The single inventory row must give exactly one history row dated today.
        Assert.Equal(1, Query("select * from inventory_hist where log_date >= @p0", Date.Today).Rows.Count)
        ' Six = three item_hit_rank rows for each of the two companies, all archived today with a
        ' rank filled in.
        Assert.Equal(6, Query("select * from item_hit_rank_archive where log_date >= @p0 and rank_desc <> ''", Date.Today).Rows.Count)
    End Sub
End Class
