' Runs the library's jobs once, the way the alert service and the scheduler service run them.
Imports Chronos.EStockCard.ClsLibraryEStockCardService

Module Program
    Sub Main()
        Dim scanner As New clsAlertScanner()
        Console.WriteLine("Alert scan time: " & scanner.GetScanDateTime().ToString())
        ' The scan is skipped when IsTodayEventScanned reports true, which the tests tie to a
        ' trigger row stamped today, so a second run on the same day does not scan again.
        If scanner.IsTodayEventScanned() Then
            Console.WriteLine("Today's alert events are already scanned")
        Else
            Console.WriteLine("Scan alert events: " & scanner.ScanAlertEvents().ToString())
        End If
        ' Sending depends only on IsEmailMsgEnable, not on whether a scan just ran, so unsent
        ' events from earlier scans can go out too.
        If scanner.IsEmailMsgEnable() Then
            Console.WriteLine("Send alert e-mails: " & scanner.SendAlertMsgToMailBox().ToString())
        End If

        Dim scheduler As New clsEStockScheduler()
        Console.WriteLine("Backup time: " & scheduler.GetScanDateTime().ToString())
        If scheduler.IsTodayBackupDone() Then
            Console.WriteLine("Today's backup is already done")
        Else
            Dim msg As String = String.Empty
            Console.WriteLine("Maintenance: " & scheduler.ExecuteAllMaintenanceTask(msg).ToString())
            Console.WriteLine("Message: " & msg)
            ' The backup time is updated right after maintenance, whatever result that call
            ' printed.
            Console.WriteLine("Update last backup time: " & scheduler.UpdateLastBackupTime().ToString())
        End If
    End Sub
End Module
