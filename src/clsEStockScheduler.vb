' Runs a daily maintenance pass over an SQL Server database reached through the eStock connection
' string: a full backup copied into a configured folder, rank letters recomputed for items,
' locations and items per location from cumulative hit shares, and dated snapshot rows written
' into archive tables. ExecuteAllMaintenanceTask calls these steps in that order and returns the
' first status that isn't Success. Database work goes through the one m_dbConn field; several
' methods replace it with a new connection and most close it before returning, so no method can
' assume it stays open between calls. Timestamps in chronos_system record when the backup and the
' archiving last ran.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Fields are initialised in declaration order when an instance is created, so g_ConnString has
''' already been read when m_dbConn and the connection string builder below are built from it.
''' </summary>
Public Class clsEStockScheduler

    'String constant
    Private g_dateconst As String = "yyyy/MM/dd"

    'Members which will be retrieve from table
    Public g_strBackupDir As String = "C:\Program Files\Chronos Process Integration\Chronos eStockCard Client 3\Data"
    ''' <summary>
    ''' Default plan name; GetBackupConfig replaces it with data_backup_interval when that column
    ''' isn't null, and GetDatabaseFileName compares it trimmed and upper-cased, so "plan2 " selects
    ''' PLAN2.
    ''' </summary>
    Private g_OptionBackupPlan As String = "Plan1"

    ' Member
    Public g_SQLServerServiceName As String = "SQL Server (ESTOCKCARD3)"
    ''' <summary>
    ''' Value name looked up under the registry's Instance Names\SQL key to find this instance's
    ''' folder key, whose MSSQLServer subkey holds the server's BackupDirectory.
    ''' </summary>
    Private g_InstanceName As String = "ESTOCKCARD3"

    ''' <summary>
    ''' The connection string named eStock in the host program's configuration file.
    ''' </summary>
    Private g_ConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("eStock")?.ConnectionString
    ''' <summary>
    ''' Connection used by every database step of this class; several methods close, dispose and
    ''' replace it with a new SqlConnection built from g_ConnString, so code must not hold on to an
    ''' earlier instance across calls.
    ''' </summary>
    Private m_dbConn As New SqlConnection(g_ConnString)

    ''' <summary>
    ''' Parses the same connection string once at construction; the user, password and data source
    ''' fields below are snapshots taken at that moment.
    ''' </summary>
    Private g_ConnStringParts As New SqlConnectionStringBuilder(g_ConnString)
    Private g_User As String = g_ConnStringParts.UserID
    Private g_SaPassword As String = g_ConnStringParts.Password
    Private g_DBInstance As String = g_ConnStringParts.DataSource


#Region "Backup & Maintenance related"
    ''' <summary>
    ''' Result of each maintenance step. Success is the first member and therefore the value 0,
    ''' which is also what a function of this type returns if it exits without assigning its result.
    ''' </summary>
    Public Enum MaintenanceTaskStatus
        Success
        FailedAtBackup
        FailedAtUpdateItemRank
        FailedAtUpdateItemPerLocRank
        FailedAtUpdateLocRank
        FailedAtGenHistRecord
        CannotCreateBackupFolder
        SqlServiceNotUpYet
        SqlServiceNotFound
    End Enum

    ''' <summary>
    ''' Renames column ColName of TableName to FinalColName through sp_rename, which takes the
    ''' object as "Table.Column" plus the 'COLUMN' type argument. With OpenConnection True the
    ''' method opens and closes dbset itself; with False the caller must pass a connection that is
    ''' already open and it is left open. A SqlException is logged to the event log and gives False,
    ''' as does an ExecuteNonQuery result of -1; other exceptions, such as opening a connection that
    ''' is already open, propagate after the Finally block has run.
    ''' </summary>
    Public Function RenameColumn(ByRef dbset As SqlClient.SqlConnection, ByVal TableName As String, ByVal ColName As String, ByVal FinalColName As String, Optional ByVal OpenConnection As Boolean = True) As Boolean
        Dim dbold As SqlClient.SqlCommand
        Dim retval As Integer
        Dim Ret As Boolean = True
        Try
            If OpenConnection Then
                dbset.Open()
            End If
            dbold = New SqlClient.SqlCommand
            dbold.Connection = dbset
            dbold.CommandTimeout = 3600
            dbold.CommandText = " EXEC sp_rename @ObjName, @NewName, 'COLUMN';"
            dbold.Parameters.AddWithValue("@ObjName", TableName & "." & ColName)
            ' AddWithValue with Nothing would leave the parameter without a value, so a missing
            ' new name is sent as an empty string instead.
            dbold.Parameters.AddWithValue("@NewName", If(FinalColName, String.Empty))
            retval = dbold.ExecuteNonQuery()
            If retval = -1 Then
                Ret = False
            End If
        Catch err As SqlClient.SqlException
            EventLog.WriteEntry("EStockSchedular Log", err.Message, EventLogEntryType.Error)
            Ret = False
        Finally
            ' Closes only what this call opened, so a caller passing False keeps its connection
            ' open for its next statement; the close also runs when Open itself failed.
            If OpenConnection Then
                dbset.Close()
            End If
        End Try
        Return Ret
    End Function
    'To check and see for any missing column
    Public Function IsColumnExists(ByRef dbset As SqlClient.SqlConnection, ByVal TableName As String, ByVal ColName As String, Optional ByVal OpenConnection As Boolean = True) As Boolean
        Dim dbold As SqlClient.SqlCommand
        Dim Ret As Boolean = True
        Try
            If OpenConnection Then
                dbset.Open()
            End If
            dbold = New SqlClient.SqlCommand
            dbold.Connection = dbset
            dbold.CommandTimeout = 3600
            dbold.CommandText = "Select * from INFORMATION_SCHEMA.COLUMNS where column_name=@ColName and table_name=@TableName;"
            dbold.Parameters.AddWithValue("@ColName", If(ColName, String.Empty))
            dbold.Parameters.AddWithValue("@TableName", If(TableName, String.Empty))
            ' Each test calls ExecuteScalar again, so the query can run up to three times.
            ' ExecuteScalar returns the first column of the first row, TABLE_CATALOG, which holds
            ' the database name on a match and is Nothing when no row matches.
            If Convert.IsDBNull(dbold.ExecuteScalar()) Then
                Ret = False
            ElseIf dbold.ExecuteScalar() Is Nothing Then
                Ret = False
            ElseIf CStr(dbold.ExecuteScalar()).Trim = String.Empty Then
                Ret = False
            End If
        Catch err As SqlClient.SqlException
            EventLog.WriteEntry("EStockSchedular Log", err.Message, EventLogEntryType.Error)

        Finally
            If OpenConnection Then
                dbset.Close()
            End If
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Returns True only when chronos_system's last_backup_time falls on today's local date. If
    ''' that column doesn't exist yet, the older total_run_time column is renamed in chronos_system
    ''' and predef_chronos_system and the call returns False without reading anything. Errors are
    ''' logged and give False. Example: a value stamped at 23:50 the previous day gives False; one
    ''' stamped at 00:10 today gives True.
    ''' </summary>
    Public Function IsTodayBackupDone() As Boolean
        IsTodayBackupDone = False
        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If
            'First check: the column name for last_backup_time = total_run_time
            'Change that to last_backup_time if so.
            If IsColumnExists(m_dbConn, "chronos_system", "last_backup_time", False) = False Then
                RenameColumn(m_dbConn, "chronos_system", "total_run_time", "last_backup_time", False)
                RenameColumn(m_dbConn, "predef_chronos_system", "total_run_time", "last_backup_time", False)
            Else
                Dim lbt_command As New SqlCommand
                lbt_command.Connection = m_dbConn
                lbt_command.CommandTimeout = 3600
                lbt_command.CommandText = " select top 1 last_backup_time from chronos_system;"
                ' The scalar is fetched up to three times; top 1 without an ORDER BY reads
                ' whichever row the server returns first, and a value that isn't a date, or isn't
                ' today's, leaves the result False.
                If Convert.IsDBNull(lbt_command.ExecuteScalar()) = False AndAlso IsDate(lbt_command.ExecuteScalar) = True Then
                    If CDate(lbt_command.ExecuteScalar).Date = Today Then
                        IsTodayBackupDone = True
                        ' Exit Try jumps straight to Finally, which closes the connection.
                        Exit Try
                    End If
                Else
                    IsTodayBackupDone = False
                End If

            End If
        Catch err As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockSchedular Log", err.Message, EventLogEntryType.Error)
            IsTodayBackupDone = False
        Finally
            ' Runs after the Catch as well; closing an already closed SqlConnection has no effect,
            ' so the second close there changes nothing.
            m_dbConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Stamps last_backup_time with the server's getdate() on every row of chronos_system, running
    ''' the same column rename first so the UPDATE has a column to write. Returns True on success;
    ''' any exception closes the connection, logs a fixed message and returns False.
    ''' IsTodayBackupDone later compares this server time against the local date of the machine
    ''' running this code.
    ''' </summary>
    Public Function UpdateLastBackupTime() As Boolean
        UpdateLastBackupTime = False
        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If
            If IsColumnExists(m_dbConn, "chronos_system", "last_backup_time", False) = False Then
                RenameColumn(m_dbConn, "chronos_system", "total_run_time", "last_backup_time", False)
                RenameColumn(m_dbConn, "predef_chronos_system", "total_run_time", "last_backup_time", False)
            End If
            Dim cmd As New SqlCommand
            cmd.Connection = m_dbConn
            cmd.CommandTimeout = 3600
            cmd.CommandText = " Update chronos_system set last_backup_time = getdate() "
            cmd.ExecuteNonQuery()
            UpdateLastBackupTime = True
        Catch err As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockSchedular Log", "Update last backup time failed.", EventLogEntryType.Error)
            UpdateLastBackupTime = False
        Finally
            m_dbConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns backup_time from chronos_system. On first use the older data_archive_time column is
    ''' renamed to backup_time in both system tables and chronos_system is seeded with a fixed start
    ''' value; a null value is seeded the same way and read again. When no row exists, the value
    ''' isn't a date or an exception is logged, the result is Nothing, which for Date is
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function GetScanDateTime() As DateTime
        'First time run: backup_time is initialised to 2010-01-01 12:00:00
        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If
            Dim cm As New SqlCommand
            cm.Connection = m_dbConn
            cm.CommandTimeout = 3600
            If IsColumnExists(m_dbConn, "chronos_system", "backup_time", False) = False Then
                RenameColumn(m_dbConn, "chronos_system", "data_archive_time", "backup_time", False)
                RenameColumn(m_dbConn, "predef_chronos_system", "data_archive_time", "backup_time", False)
                cm.CommandText = "update chronos_system set backup_time='2010-01-01 12:00:00'"
                cm.ExecuteNonQuery()
            End If
            cm.CommandText = "SELECT top 1 backup_time from chronos_system;"
            ' With no row at all ExecuteScalar returns Nothing rather than DBNull, so this test is
            ' False and IsDate(Nothing) below then leaves the result unassigned.
            If Convert.IsDBNull(cm.ExecuteScalar) = True Then
                cm.CommandText = "update chronos_system set backup_time='2010-01-01 12:00:00'"
                cm.ExecuteNonQuery()
                cm.CommandText = "SELECT top 1 backup_time from chronos_system;"
                If IsDate(cm.ExecuteScalar()) = True Then
                    GetScanDateTime = CDate(cm.ExecuteScalar())
                End If
            Else
                If IsDate(cm.ExecuteScalar()) = True Then
                    GetScanDateTime = CDate(cm.ExecuteScalar())
                End If
            End If
        Catch err As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockSchedular Log", err.Message, EventLogEntryType.Error)
            GetScanDateTime = Nothing
        Finally
            m_dbConn.Close()
        End Try
    End Function

    'To clean up the string before send into sql command
    Public Function FixString(ByVal SourceString As String) As String
        If SourceString Is Nothing Then Return Nothing
        SourceString = SourceString.Replace("'", "''")
        Return SourceString
    End Function

    'To get the backup configurations from database
    Private Sub GetBackupConfig()
        Try
            m_dbConn = New SqlConnection(g_ConnString)
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            Dim sqlCmd = New SqlCommand
            sqlCmd.Connection = m_dbConn
            sqlCmd.CommandTimeout = 3600
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "SELECT data_backup_interval, data_backup_dir from chronos_system where company_id = 1;"
            Dim datareader As SqlDataReader = sqlCmd.ExecuteReader()
            ' Read returns False when the query yields no row; HasRows is then False too, so the
            ' column reads below are skipped.
            datareader.Read()

            If datareader.HasRows Then
                ' Column 1 is data_backup_dir and column 0 is data_backup_interval, following the
                ' SELECT list; GetString throws if either isn't a string column, which ends in the
                ' Catch.
                If datareader.IsDBNull(1) = False Then
                    g_strBackupDir = datareader.GetString(1)
                End If

                If datareader.IsDBNull(0) = False Then
                    g_OptionBackupPlan = datareader.GetString(0)
                End If
            End If
            datareader.Close()
            sqlCmd.Dispose()
            datareader = Nothing
            m_dbConn.Close()
        Catch err As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure g_strBackupDir exists, creating it together with any missing parent folders when
    ''' absent. A failure to create it returns CannotCreateBackupFolder; an existing folder or a
    ''' successful creation returns Success.
    ''' </summary>
    Private Function VerifyBackupConfig() As MaintenanceTaskStatus
        Dim isDir As Boolean
        isDir = My.Computer.FileSystem.DirectoryExists(g_strBackupDir)
        If isDir = False Then
            Try
                ' Creates the backup folder when it is absent.
                My.Computer.FileSystem.CreateDirectory(g_strBackupDir)
            Catch err As Exception
                Return MaintenanceTaskStatus.CannotCreateBackupFolder
            End Try
        End If
        isDir = False
        Return MaintenanceTaskStatus.Success
    End Function
    ''' <summary>
    ''' Returns midnight on the first day of dteDate's month through DateSerial. Example: 15:30 on
    ''' the 17th gives 00:00 on the 1st of that same month and year.
    ''' </summary>
    Private Function FirstOfMonth(ByVal dteDate As Date) As Date
        'Create a date value for the 1st of the month, based on the incoming date
        'with a time value of 00:00:00
        If Not IsDate(dteDate) Then dteDate = Now
        FirstOfMonth = DateSerial(Year(dteDate), Month(dteDate), 1)
    End Function
    'Get the backup database file name according to the backup plan. This function will return a collection of file name to copy
    Private Function GetDatabaseFileName(ByVal BackupPlan As String) As ArrayList
        '1) Plan1 : database file name = EStockCard_DayOfWeek.bak
        '           Full backup on daily basis 
        '2) Plan2 : database file name = 1) EStockCard_DayOfWeek.bak for every day(DayOfWeek).
        '                                      e.g Monday to file EStockCard_Monday....
        '                                      e.g Sunday to file EStockCard_Sunday....
        '                                   2) EStockCard_MonthYearDayOfWeek.bak for every first day of the month
        '3) Plan3 : database file name = not sure yet, no spec available

        Dim dbName As String = "eStock"
        Dim TodayDate As String = Format(Today(), g_dateconst)
        Dim TodayMonth As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(Today.Month)
        Dim TodayDay As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.GetDayName(Today.DayOfWeek)
        Dim FileNames As New ArrayList

        Select Case BackupPlan.ToUpper.Trim
            Case "PLAN1"
                'all file name have the format of EStockCard_????.bak while ???? is day of week
                FileNames.Add(dbName & "_" & TodayDay)

            Case "PLAN2"
                'if the backup is triggered for morning of first day of the month, file name has the format of
                'EStockCard_????.bak and EStockCard_MonthYear????.bak otherwise file name only
                'has the format of EStockCard_????.bak
                FileNames.Add(dbName & "_" & TodayDay)
                ' True only on the 1st, since FirstOfMonth returns that day at midnight and Today
                ' has no time part. Example: on a 1st that is a Sunday the list holds
                ' eStock_Sunday plus eStock_ followed by the month name, an underscore and Sunday;
                ' that monthly file is replaced only when the same month name meets the same
                ' weekday on a 1st again.
                If Today.Date = FirstOfMonth(Today) Then
                    FileNames.Add(dbName & "_" & TodayMonth & "_" & TodayDay)
                End If
            Case "PLAN3"

        End Select

        dbName = Nothing
        TodayDay = Nothing
        TodayMonth = Nothing
        TodayDate = Nothing

        Return FileNames
    End Function

#End Region

    ''' <summary>
    ''' Runs backup, item rank, location rank, item-per-location rank and history archiving in that
    ''' order and returns the first status other than Success, so a failed backup leaves ranks and
    ''' archives untouched for this run. msg is only written by the backup and history steps, with
    ''' the exception text of their failure.
    ''' </summary>
    Public Function ExecuteAllMaintenanceTask(ByRef msg As String) As MaintenanceTaskStatus
        Dim result As MaintenanceTaskStatus
        '1) Do Backup
        result = DoDataBackup(msg)
        If result <> MaintenanceTaskStatus.Success Then Return result
        '2) Update ItemRank Table
        result = UpdateItemHitRankTable()
        If result <> MaintenanceTaskStatus.Success Then Return result
        '4) Update LocationRank Table
        result = UpdateLocationHitRankTable()
        If result <> MaintenanceTaskStatus.Success Then Return result
        '3) Update ItemPerLocRank Table
        result = UpdateItemHitRankPerLocTable()
        If result <> MaintenanceTaskStatus.Success Then Return result
        '5) Create Record for all historical table
        result = GenerateRecordForHistoryTable(msg)
        If result <> MaintenanceTaskStatus.Success Then Return result

        Return MaintenanceTaskStatus.Success
    End Function

    '1) Do Backup
    Public Function DoDataBackup(ByRef msg As String) As MaintenanceTaskStatus
        Try
            'first try get in and find out the sql server service is up or down
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            ' Creating a ServiceController doesn't touch the service; reading Status does, and
            ' throws InvalidOperationException when no such service exists, which the Catch maps
            ' to SqlServiceNotFound.
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                DoDataBackup = MaintenanceTaskStatus.SqlServiceNotUpYet
                Exit Function
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            DoDataBackup = MaintenanceTaskStatus.SqlServiceNotFound
            Exit Function
        End Try
        DoDataBackup = MaintenanceTaskStatus.Success
        Dim DBInstance As String
        Dim regkey As Microsoft.Win32.RegistryKey
        Try
            '1) GET BACKUPPLAN FROM DB
            GetBackupConfig()

            '2) verify backup config
            '   a)make sure backup directory is here
            If VerifyBackupConfig() <> MaintenanceTaskStatus.Success Then Return MaintenanceTaskStatus.CannotCreateBackupFolder

            '3) Retrieve database file name follow the backup plan selected
            Dim FileNames As ArrayList = GetDatabaseFileName(g_OptionBackupPlan)
            DBInstance = String.Empty
            'HKEY_LOCAL_MACHINE\Software\Microsoft\Microsoft SQL Server\Instance Names\SQL
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL")
            If regkey Is Nothing = False Then
                Dim sResult As String
                sResult = regkey.GetValue(g_InstanceName)
                If sResult Is Nothing = False Then
                    DBInstance = sResult
                Else
                    DBInstance = "MSSQL.1"
                End If
                sResult = Nothing
                regkey.Close()
            End If

            'Using the above instance, we can retrieve the backupdirectory as follow
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\" & DBInstance & "\MSSQLServer")
            If regkey Is Nothing = False Then
                Dim dir As String
                ' BackupDirectory is the folder the SQL Server service writes backups to; the file
                ' is afterwards read back through that same path, so the path must be reachable
                ' from the machine running this code. A missing value skips every backup.
                dir = regkey.GetValue("BackupDirectory")
                If dir Is Nothing = False Then

                    If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()

                    Dim dcmd As New SqlCommand
                    For Each fname As String In FileNames
                        Dim bakfilename As String = String.Empty

                        '4) the bak file name which created on daily basis
                        bakfilename = dir & "\" & fname & ".bak"

                        '5) check file existence
                        If File.Exists(bakfilename) Then
                            My.Computer.FileSystem.DeleteFile(bakfilename)
                        End If

                        '6) run backup database sql
                        dcmd.CommandType = CommandType.Text
                        dcmd.Connection = m_dbConn
                        ' The database name is fixed; NAME labels the backup set and STATS = 10
                        ' asks the server for a progress message every ten percent. The path sits
                        ' inside a quoted N'...' literal, so it must not contain a single quote.
                        dcmd.CommandText = "BACKUP DATABASE [eStock] TO  DISK = N'" & dir & "\" & fname & ".bak' WITH NOFORMAT, NOINIT,  NAME = N'eStock-Full Database Backup', SKIP, NOREWIND, NOUNLOAD,  STATS = 10"
                        dcmd.CommandTimeout = 3600
                        dcmd.ExecuteNonQuery()
                        'when file has been backup to dump directory, file has be delete then copy to backupdirectory
                        If g_strBackupDir.EndsWith("\") = False Then g_strBackupDir = g_strBackupDir & "\"
                        ' Overwrite True replaces the copy of the same name from an earlier run,
                        ' which is what makes the weekday names rotate.
                        My.Computer.FileSystem.CopyFile(dir & "\" & fname & ".bak", g_strBackupDir & fname & ".bak", True)
                        My.Computer.FileSystem.DeleteFile(dir & "\" & fname & ".bak")
                        fname = Nothing
                    Next
                    dcmd.Dispose()
                End If
                dir = Nothing
                regkey.Close()
            End If
            regkey = Nothing
            FileNames = Nothing
            m_dbConn.Close()
            Return MaintenanceTaskStatus.Success
        Catch err As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            msg = err.Message
            Return MaintenanceTaskStatus.FailedAtBackup
        End Try
    End Function


#Region "Item/Location/ItemperLoc Hit Ranking"
    '2) Maintain ItemHitRank Table
    Public Function UpdateItemHitRankTable() As MaintenanceTaskStatus
        Try
            'first try get in and find out the sql server service is up or down
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                UpdateItemHitRankTable = MaintenanceTaskStatus.SqlServiceNotUpYet
                Exit Function
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            UpdateItemHitRankTable = MaintenanceTaskStatus.SqlServiceNotFound
            Exit Function
        End Try

        Try
            'delete old connection,if have
            If m_dbConn IsNot Nothing Then
                If m_dbConn.State = ConnectionState.Open Then
                    m_dbConn.Close()
                End If
                m_dbConn.Dispose()
                m_dbConn = Nothing
            End If

            m_dbConn = New SqlConnection(g_ConnString)
            If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()
            Dim cm As New SqlCommand
            Dim ds_updatePeriod, ds_period As New DataSet
            Dim sda As New SqlDataAdapter
            cm.Connection = m_dbConn
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 3600
            sda.SelectCommand = cm
            ' Drops what a failed run left in the work space, so that no stale rank is joined.
            cm.CommandText = "TRUNCATE table work_space_item_hit_rank;"
            cm.ExecuteNonQuery()
            Dim ds_company As New DataSet
            ' Each company id drives one pass of the loop below; an empty company_profile leaves
            ' every rank unchanged.
            sda.SelectCommand.CommandText = " select id from company_profile;"
            sda.Fill(ds_company, "company")

            For Each row As DataRow In ds_company.Tables(0).Rows
                ' sum stays 0 when the company has no rows, since SUM then returns NULL, and the
                ' whole company is skipped further down.
                Dim sum As Double = 0.0
                Dim company_id As Integer = CInt(row.Item("id"))
                'cal the accumulate sum of hit
                cm.CommandText = " select sum(hit) from item_hit_rank where company_id=" & company_id & ";"
                ' The reader is closed before the next command runs, since a SqlConnection allows
                ' one open reader at a time unless multiple active result sets are enabled.
                Dim dr As SqlDataReader = cm.ExecuteReader
                dr.Read()
                If dr.IsDBNull(0) = False Then
                    sum = dr.GetInt64(0)
                End If

                dr.Close()

                'get the period accumulate
                ds_period = New DataSet
                ds_updatePeriod = New DataSet
                ' The table is filled as Item_rank and later read as item_rank; DataSet table
                ' lookup falls back to a case-insensitive match, so both names reach the same
                ' table.
                sda.SelectCommand.CommandText = " select * from hit_rank where type='Item' and company_id=" & company_id & ";"
                sda.SelectCommand.CommandTimeout = 3600
                sda.Fill(ds_period, "Item_rank")

                sda.SelectCommand.CommandText = " select item_code, item_uom, " & _
                                                " CAST(coalesce(hit, 0) as INTEGER) as hit,  " & _
                                                " CAST(coalesce(accum_qty, 0) as FLOAT) as accum_qty, " & _
                                                " CAST(coalesce(rank_desc,'') as NVARCHAR (50)) as rank_desc, company_id, " & _
                                                " 0 as percentage_hit from item_hit_rank where company_id =" & company_id & " order by hit desc;"
                sda.SelectCommand.CommandTimeout = 3600
                sda.Fill(ds_updatePeriod, "item_hit_rank")

                If sum > 0 Then
                    ' acc is an Integer, so a running total above Integer.MaxValue throws
                    ' OverflowException and the step returns FailedAtUpdateItemRank.
                    Dim acc As Integer = 0
                    For Each r As DataRow In ds_updatePeriod.Tables("item_hit_rank").Rows
                        acc += CInt(r("hit"))
                        If acc > 0 Then
                            ' Worked example: hits 50, 30 and 20 give sum 100 and running totals
                            ' 50, 80 and 100, so the shares 0.5, 0.8 and 1.0 become 50, 80 and
                            ' 100. With hits 2 and 1 the first share 0.667 rounds to 0.67 and
                            ' becomes 67; Math.Round sends a midpoint to the even digit.
                            r("percentage_hit") = Math.Round((acc / sum), 2) * 100
                            ' Picks the first hit_rank band where value_frm <= percentage <=
                            ' value_to. The bands for the company must cover every percentage that
                            ' can occur up to 100. With no match, the (0) index throws and the
                            ' step fails.
                            r("rank_desc") = ds_period.Tables("item_rank").Select("value_frm <=" & r("percentage_hit").ToString & " and  " & r("percentage_hit").ToString & "<= value_to ")(0)("rank_desc").ToString
                            ' percentage_hit stays in the DataSet; only rank_desc reaches the
                            ' database, through this work-space row carrying item_code, item_uom
                            ' and company_id.
                            cm.CommandText = "Insert into work_space_item_hit_rank (item_code, item_uom, rank_desc, company_id) values ('" + FixString(r("item_code").ToString) + "', '" + FixString(r("item_uom").ToString) + "', '" + FixString(r("rank_desc").ToString) + "', " & company_id & ");"
                            cm.CommandTimeout = 3600
                            cm.ExecuteNonQuery()
                        Else
                            ' A row reached before any hit has accumulated gets percentage 0 and
                            ' rank Z without a band lookup.
                            r("percentage_hit") = 0
                            r("rank_desc") = "Z"
                            'store the null percentage hit item into worspace...after that, will delete all of
                            cm.CommandText = "Insert into work_space_item_hit_rank (item_code, item_uom, rank_desc, company_id) values ('" + FixString(r("item_code").ToString) + "', '" + FixString(r("item_uom").ToString) + "','Z', " & company_id & ");"
                            cm.CommandTimeout = 3600
                            cm.ExecuteNonQuery()
                        End If
                        r = Nothing
                    Next
                    '1) update in workspace table into hitrank table
                    cm.CommandText = " Update item_hit_rank set rank_desc=work_space_item_hit_rank.rank_desc from work_space_item_hit_rank where work_space_item_hit_rank.item_code=item_hit_rank.item_code and work_space_item_hit_rank.item_uom=item_hit_rank.item_uom and item_hit_rank.company_id=" & company_id & ";"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()
                    '2)truncate all the record of work_space_item_hit_rank table
                    cm.CommandText = "TRUNCATE table work_space_item_hit_rank;"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()

                    'ds_updatePeriod has perform the percentage_hit into rank desc
                    'update hit rank base on ds_updatePeriod
                End If
            Next
            ds_updatePeriod.Dispose()
            cm.Dispose()
            ds_company.Dispose()
            ds_period.Dispose()
            sda.Dispose()
            m_dbConn.Close()
            Return MaintenanceTaskStatus.Success
        Catch err As Exception
            m_dbConn.Close()
            Return MaintenanceTaskStatus.FailedAtUpdateItemRank
        End Try
    End Function

    ''' <summary>
    ''' Same ranking as UpdateItemHitRankTable but over all of location_hit_rank at once, with no
    ''' split by company: one hit total, all Location bands from hit_rank, and a work space matched
    ''' on lct_code alone. There is no check that the total is above zero; when every location has
    ''' zero hits the running total never rises and every location gets rank Z. Any exception
    ''' returns FailedAtUpdateLocRank.
    ''' </summary>
    Public Function UpdateLocationHitRankTable() As MaintenanceTaskStatus
        'first try get in and find out the sql server service is up or down
        Try
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                UpdateLocationHitRankTable = MaintenanceTaskStatus.SqlServiceNotUpYet
                Exit Function
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            UpdateLocationHitRankTable = MaintenanceTaskStatus.SqlServiceNotFound
            Exit Function
        End Try


        'cal the accumulate sum of hit
 
        Try
            'delete old connection,if have
            If m_dbConn IsNot Nothing Then
                If m_dbConn.State = ConnectionState.Open Then
                    m_dbConn.Close()
                End If
                m_dbConn.Dispose()
                m_dbConn = Nothing
            End If
            m_dbConn = New SqlConnection(g_ConnString)
            If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()
            Dim cm As New SqlCommand
            cm.Connection = m_dbConn
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 3600
            Dim sda As New SqlDataAdapter
            sda.SelectCommand = cm
            ' Drops what a failed run left in the work space, so that no stale rank is joined.
            cm.CommandText = "TRUNCATE table work_space_location_hit_rank;"
            cm.ExecuteNonQuery()
            Dim sum As Double = 0.0
            Dim dr As SqlDataReader

            Dim ds_period As DataSet, ds_updatePeriod As New DataSet
            cm.CommandText = " select sum(hit) from location_hit_rank ;"
            cm.CommandTimeout = 3600
            dr = cm.ExecuteReader
            dr.Read()
            If dr.IsDBNull(0) = False Then
                sum = dr.GetInt64(0)
            End If
            dr.Close()

            ds_period = New DataSet
            ds_updatePeriod = New DataSet
            ' Location bands of every company are loaded together, so the first one whose range
            ' holds a share decides the rank.
            sda.SelectCommand.CommandText = " select * from hit_rank where type='Location' "
            sda.Fill(ds_period, "location_rank")

            sda.SelectCommand.CommandText = " Select lct_code," & _
                                            " CAST(coalesce(hit, 0) as INTEGER) as hit, " & _
                                            " CAST(coalesce(rank_desc,'') as NVARCHAR (50)) as rank_desc, " & _
                                            " 0 as percentage_hit from location_hit_rank order by hit desc;"
            sda.SelectCommand.CommandTimeout = 3600
            sda.Fill(ds_updatePeriod, "location_hit_rank")

            Dim acc As Integer = 0
            For Each r As DataRow In ds_updatePeriod.Tables("location_hit_rank").Rows

                acc += CInt(r("hit"))
                If acc > 0 Then
                    ' Same rounding as the item ranking: a location whose running total reaches 80
                    ' of 100 hits gets 80 and the rank of the band that holds 80.
                    r("percentage_hit") = Math.Round((acc / sum), 2) * 100
                    r("rank_desc") = ds_period.Tables("location_rank").Select("value_frm <=" & r("percentage_hit").ToString & " and " & r("percentage_hit").ToString & " <= value_to ")(0)("rank_desc").ToString
                    cm.CommandText = "Insert into work_space_location_hit_rank (lct_code, rank_desc) values ('" + FixString(r("lct_code").ToString) + "', '" + FixString(r("rank_desc").ToString) + "');"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()
                Else
                    ' The 100 stays in the DataSet; only the Z rank is written.
                    r("percentage_hit") = 100
                    r("rank_desc") = "Z"
                    'store the null percentage hit item into worspace...after that, will delete all of
                    cm.CommandText = "Insert into work_space_location_hit_rank (lct_code, rank_desc) values ('" + FixString(r("lct_code").ToString) + "','Z' );"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()
                End If
                r = Nothing
            Next


            '1) update in workspace table into hitrank table
            cm.CommandText = " Update location_hit_rank set rank_desc=work_space_location_hit_rank.rank_desc from work_space_location_hit_rank where work_space_location_hit_rank.lct_code=location_hit_rank.lct_code ;"
            cm.CommandTimeout = 3600
            cm.ExecuteNonQuery()
            '2)truncate all the record of work_space_location_hit_rank table
            cm.CommandText = "TRUNCATE table work_space_location_hit_rank;"
            cm.ExecuteNonQuery()
            'ds_updatePeriod has perform the percentage_hit into rank desc
            'update hit rank base on ds_updatePeriod

            ds_period.Dispose()
            ds_updatePeriod.Dispose()
            cm.Dispose()
            dr = Nothing
            sda.Dispose()
            m_dbConn.Close()
            Return MaintenanceTaskStatus.Success
        Catch err As Exception
            m_dbConn.Close()
            Return MaintenanceTaskStatus.FailedAtUpdateLocRank
        End Try
    End Function


    ''' <summary>
    ''' Ranks each company's item-and-location rows of item_hitrank_perloc together as one list
    ''' ordered by hit, against the company's Item bands, so one item can hold different ranks at
    ''' different locations. Companies whose hit total is zero are skipped and keep their ranks.
    ''' Ranks are copied back through a work space matched on item, unit of measure, location and
    ''' company, which is cleared after each company. Any exception returns
    ''' FailedAtUpdateItemPerLocRank.
    ''' </summary>
    Public Function UpdateItemHitRankPerLocTable() As MaintenanceTaskStatus
        Try
            'first try get in and find out the sql server service is up or down
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                UpdateItemHitRankPerLocTable = MaintenanceTaskStatus.SqlServiceNotUpYet
                Exit Function
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            UpdateItemHitRankPerLocTable = MaintenanceTaskStatus.SqlServiceNotFound
            Exit Function
        End Try

        Try

            'delete old connection,if have
            If m_dbConn IsNot Nothing Then
                If m_dbConn.State = ConnectionState.Open Then
                    m_dbConn.Close()
                End If
                m_dbConn.Dispose()
                m_dbConn = Nothing
            End If
            m_dbConn = New SqlConnection(g_ConnString)
            If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()
            Dim cm As New SqlCommand
            ' Dim with As New gives each listed variable its own new DataSet.
            Dim ds_updatePeriod, ds_period As New DataSet
            Dim sda As New SqlDataAdapter
            cm.Connection = m_dbConn
            cm.CommandType = CommandType.Text
            cm.CommandTimeout = 3600
            sda.SelectCommand = cm
            ' Drops what a failed run left in the work space, so that no stale rank is joined.
            cm.CommandText = "TRUNCATE table work_space_item_hitrank_perloc;"
            cm.ExecuteNonQuery()
            Dim ds_company As New DataSet
            sda.SelectCommand.CommandText = " select id from company_profile;"
            sda.Fill(ds_company, "company")

            For Each row As DataRow In ds_company.Tables(0).Rows
                Dim sum As Double = 0.0
                Dim company_id As Integer = CInt(row.Item("id"))
                'cal the accumulate sum of hit
                cm.CommandText = " select sum(hit) from item_hitrank_perloc where company_id=" & company_id & ";"
                Dim dr As SqlDataReader = cm.ExecuteReader
                dr.Read()
                If dr.IsDBNull(0) = False Then
                    ' The hit total is read here with GetInt32, so SUM must come back as an int
                    ' for this line to succeed.
                    sum = dr.GetInt32(0)
                End If
                dr.Close()
                dr = Nothing

                ' The band and row DataSets are rebuilt inside this branch for every company with
                ' hits, so one company's bands never decide another's ranks.
                If sum > 0 Then
                    'get the period accumulate
                    ds_period = New DataSet
                    ds_updatePeriod = New DataSet
                    sda.SelectCommand.CommandText = " select * from hit_rank where type='Location' and company_id=" & company_id & ";"
                    sda.SelectCommand.CommandTimeout = 3600
                    sda.Fill(ds_period, "location_rank")

                    sda.SelectCommand.CommandText = " select * from hit_rank where type='Item' and company_id=" & company_id & ";"
                    sda.SelectCommand.CommandTimeout = 3600
                    sda.Fill(ds_period, "Item_rank")

                    sda.SelectCommand.CommandText = " Select item_code, item_uom, lct_code, " & _
                                                   " CAST(coalesce(hit, 0) as INTEGER) as hit, company_id,  " & _
                                                   " CAST(coalesce(accum_qty, 0) as FLOAT) as accum_qty,  " & _
                                                   " CAST(coalesce(rank_desc,'') as NVARCHAR (50)) as rank_desc, " & _
                                                   " 0 as percentage_hit from item_hitrank_perloc where company_id =" & company_id & " order by hit desc;"
                    'Change script to added on location and company_id


                    sda.Fill(ds_updatePeriod, "item_hitrank_perloc")
                    Dim acc As Integer = 0
                    For Each r As DataRow In ds_updatePeriod.Tables("item_hitrank_perloc").Rows
                        acc += CInt(r("hit"))
                        'change script to added on location and company_id
                        If acc > 0 Then
                            r("percentage_hit") = Math.Round((acc / sum), 2) * 100
                            ' Example: in a company with 200 hits, a row whose 30 hits bring the
                            ' running total to 150 gets share 0.75, so 75 is looked up in the Item
                            ' bands.
                            r("rank_desc") = ds_period.Tables("item_rank").Select("value_frm <=" & r("percentage_hit").ToString & " and " & r("percentage_hit").ToString & " <= value_to ")(0)("rank_desc").ToString
                            cm.CommandText = "Insert into work_space_item_hitrank_perloc (item_code, item_uom, lct_code, rank_desc, company_id) values ('" + FixString(r("item_code").ToString) + "', '" + FixString(r("item_uom").ToString) + "', '" + FixString(r("lct_code").ToString) + "', '" + FixString(r("rank_desc").ToString) + "', " & company_id & ");"
                            cm.CommandTimeout = 3600
                            cm.ExecuteNonQuery()
                        Else
                            r("percentage_hit") = 100
                            r("rank_desc") = "Z"
                            'store the null percentage hit item into worspace...after that, will delete all of
                            cm.CommandText = "Insert into work_space_item_hitrank_perloc (item_code, item_uom, lct_code, rank_desc, company_id) values ('" + FixString(r("item_code").ToString) + "', '" + FixString(r("item_uom").ToString) + "', '" + FixString(r("lct_code").ToString) + "','Z', " & company_id & ");"
                            cm.CommandTimeout = 3600
                            cm.ExecuteNonQuery()
                        End If
                        r = Nothing
                    Next


                    '1) update in workspace table into hitrank table
                    cm.CommandText = " Update item_hitrank_perloc set rank_desc=work_space_item_hitrank_perloc.rank_desc " & _
                                     " from work_space_item_hitrank_perloc" & _
                                     " where work_space_item_hitrank_perloc.item_code= item_hitrank_perloc.item_code" & _
                                     " and work_space_item_hitrank_perloc.item_uom = item_hitrank_perloc.item_uom" & _
                                     " and item_hitrank_perloc.company_id=" & company_id & _
                                     " and  item_hitrank_perloc.lct_code = work_space_item_hitrank_perloc.lct_code ;"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()
                    '2)truncate all the record of work_space_item_hitrank_perloc table
                    cm.CommandText = "TRUNCATE table work_space_item_hitrank_perloc;"
                    cm.CommandTimeout = 3600
                    cm.ExecuteNonQuery()

                    'ds_updatePeriod has perform the percentage_hit into rank desc
                    'update hit rank base on ds_updatePeriod
                End If
                row = Nothing
            Next
            ds_updatePeriod.Dispose()
            cm.Dispose()
            sda.Dispose()
            ds_period.Dispose()
            ds_company.Dispose()
            m_dbConn.Close()
            Return MaintenanceTaskStatus.Success
        Catch err As Exception
            m_dbConn.Close()
            Return MaintenanceTaskStatus.FailedAtUpdateItemPerLocRank
        End Try
    End Function
#End Region

    ''Purge Redundent record
    Private Sub CheckForRedundantRecord(ByVal TableName As String)
        'first try get in and find out the sql server service is up or down
        Try
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                Exit Sub
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            Exit Sub
        End Try


        Try
            'delete old connection,if have
            If m_dbConn IsNot Nothing Then
                If m_dbConn.State = ConnectionState.Open Then
                    m_dbConn.Close()
                End If
                m_dbConn.Dispose()
                m_dbConn = Nothing
            End If
            m_dbConn = New SqlConnection(g_ConnString)
            If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()
            Dim cmd As New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = m_dbConn
            cmd.CommandTimeout = 3600
            cmd.CommandText = " Select count(*) from " & TableName & "  " & _
                               "WHERE datepart(day, log_date) = datepart(day, getdate)   " & _
                               "and datepart(year, log_date) = datepart(year, getdate())   " & _
                               "and datepart(hour, log_date) = 0   " & _
                               "and datepart(minute, log_date) = 0   " & _
                               "and datepart(second, log_date) = 0 "

            Dim dr As SqlDataReader = cmd.ExecuteReader
            dr.Read()
            Dim record_to_rollback As Integer = 0
            If dr.HasRows = True Then
                If dr.GetInt32(0) > 0 Then
                    record_to_rollback = dr.GetInt32(0)
                End If
            End If

            dr.Close()

            If record_to_rollback > 0 Then
                cmd.CommandText = "  INSERT INTO [dbo].[eStock_Archive].[inventory_hist] (item_id, item_code, uom, actual_qty, reserve_qty, available_qty, log_date, company_id) " & _
                          "  SELECT item_id, item_code, uom, actual_qty, reserve_qty, available_qty, log_date, company_id from [dbo].[eStock].[inventory_hist]  " & _
                          " WHERE datepart(day, log_date) = datepart(day, getdate)  " & _
                          " and datepart(year, log_date) = datepart(year, getdate())  " & _
                          " and datepart(hour, log_date) = 0  " & _
                          " and datepart(minute, log_date) = 0  " & _
                          " and datepart(second, log_date) = 0 "
                cmd.ExecuteNonQuery()

            End If

            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If


            dr = Nothing
            cmd.Dispose()
            m_dbConn.Close()
        Catch err As SqlException
        End Try

    End Sub

#Region "Generate Record for history table"

    ''' <summary>
    ''' Archives six tables in a fixed order and stops at the first failure. Order matters: each
    ''' call reads the last archive time from chronos_system, and only the final
    ''' location_hit_rank_archive call advances it, so all six tables fill the same range of missing
    ''' days. If an earlier table fails, the time stays put and the next run redoes every table;
    ''' each day's rows are deleted before they are inserted, so a rerun replaces them instead of
    ''' doubling them.
    ''' </summary>
    Private Function GenerateRecordForHistoryTable(ByRef Msg As String) As MaintenanceTaskStatus
        '5.1) Create Todayinventory_hist for all item_code x uom x lct_code
        GenerateRecordForHistoryTable = GenHistRecForTable("inventory_hist", "inventory", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        '5.2) Create Todayinventory_detail_hist for all item_code x uom x lct_code
        GenerateRecordForHistoryTable = GenHistRecForTable("inventory_detail_hist", "inventory_detail", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        '5.3) Create Today Item Hit Ranking for Past 30 days for all item_code x uom
        GenerateRecordForHistoryTable = GenHistRecForTable("item_hit_rank_archive", "item_hit_rank", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        '5.4) Create Today Item Ranking Per Location Past 30 days for all item_code x uom x lct_code
        GenerateRecordForHistoryTable = GenHistRecForTable("item_hitrank_perloc_archive", "item_hitrank_perloc", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        '5.5)Create Today copy of label format table
        GenerateRecordForHistoryTable = GenHistRecForTable("label_format_archive", "label_format", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        '5.6) Generate Location ranking of past 30 day
        GenerateRecordForHistoryTable = GenHistRecForTable("location_hit_rank_archive", "location_hit_rank", Msg, " WHERE datepart(day, log_date) = datepart(day, getdate())   and datepart(year, log_date) = datepart(year, getdate())")
        If GenerateRecordForHistoryTable <> MaintenanceTaskStatus.Success Then Return GenerateRecordForHistoryTable

        Return MaintenanceTaskStatus.Success
    End Function

    ''' <summary>
    ''' Returns the earliest last_data_archive_time across chronos_system rows, or Today when it is
    ''' null. MIN always returns one row, so the null case covers both an empty table and unset
    ''' values. It replaces m_dbConn with a fresh connection and leaves it closed. Exceptions aren't
    ''' caught here; in GenHistRecForTable only a SqlException becomes FailedAtGenHistRecord,
    ''' anything else reaches the caller.
    ''' </summary>
    Private Function ReturnLastInventoryGenDate() As Date
        'check scheduler table for last generated date of inventory history table
        Dim cmd = New SqlCommand
        If m_dbConn IsNot Nothing Then
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            m_dbConn.Dispose()
            m_dbConn = Nothing
        End If
        m_dbConn = New SqlConnection(g_ConnString)
        cmd.CommandType = CommandType.Text
        cmd.Connection = m_dbConn
        cmd.CommandTimeout = 3600

        If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()
        cmd.CommandText = " Select min(last_data_archive_time) from  chronos_system"
        Dim dr As SqlDataReader
        dr = cmd.ExecuteReader()
        dr.Read()
        If dr.HasRows And Not dr.IsDBNull(0) Then
            ReturnLastInventoryGenDate = dr.GetDateTime(0)
            dr.Close()
            dr = Nothing
            cmd.Dispose()
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            Return ReturnLastInventoryGenDate
        End If
        ReturnLastInventoryGenDate = Today
        dr.Close()
        dr = Nothing
        cmd.Dispose()
        If m_dbConn.State = ConnectionState.Open Then
            m_dbConn.Close()
        End If
    End Function


    ''' <summary>
    ''' Builds one SQL batch that rewrites TargetTableName for every day from the day after the last
    ''' archive up to today, runs it inside a transaction and commits unless the batch reports -1
    ''' rows. For today it deletes today's rows and copies every row of SourceTableName with
    ''' getdate() appended as log_date; for a missed earlier day it deletes that day's rows and
    ''' copies the target's own rows of the day before, stamped with the missed date. A SqlException
    ''' sets msg and returns FailedAtGenHistRecord.
    ''' </summary>
    Private Function GenHistRecForTable(ByVal TargetTableName As String, ByVal SourceTableName As String, ByRef msg As String, Optional ByVal DeleteWhereClause As String = Nothing) As MaintenanceTaskStatus
        Try
            'first try get in and find out the sql server service is up or down
            Dim sqlservicecont As New ServiceProcess.ServiceController(g_SQLServerServiceName)
            If sqlservicecont.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                GenHistRecForTable = MaintenanceTaskStatus.SqlServiceNotUpYet
                Exit Function
            Else
                sqlservicecont.Dispose()
            End If
        Catch err As Exception
            GenHistRecForTable = MaintenanceTaskStatus.SqlServiceNotFound
            Exit Function
        End Try

        Try
            '1) Open Connection
            '2) Start Transaction
            '3) Get all the date which have not yet generate from the last generated date to
            '   the last date. If last generated date is 3,4,5 July and today = 25 July 2007
            '   then you will delete the info of 3,4,5 June 2007 and insert info of 5,6,7 July 2007
            '   If the difference of last generated date and today = 2 then you only insert
            '   info of today.

            '4) Generate Update Command and Execute
            '5) If 4) is failed, Rollback. Otherwise, Commit Transaction

            '6) Close Connection
            Dim cmd As SqlCommand
            Dim DatesToGenerate As New ArrayList

            Dim lastGenDate As Date = ReturnLastInventoryGenDate()
            ' DateDiff counts the midnights crossed, and each pass adds one day while keeping the
            ' time of day. Example: a last archive three days ago at 09:00 yields 09:00 two days
            ' ago, yesterday and today; Now is then added, so today always appears at least once.
            While DateDiff(DateInterval.Day, lastGenDate, Today) > 0
                lastGenDate = DateAdd(DateInterval.Day, 1, lastGenDate)
                DatesToGenerate.Add(lastGenDate)
            End While
            DatesToGenerate.Add(Now())
            If DatesToGenerate.Count = 0 Then Return MaintenanceTaskStatus.Success
            If m_dbConn.State = ConnectionState.Closed Then m_dbConn.Open()

            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = m_dbConn
            cmd.CommandTimeout = 3600

            ' BEGIN TRANSACTION is sent as its own command; the transaction belongs to the
            ' connection's session, so the batch and the COMMIT or ROLLBACK below must run on this
            ' same open connection.
            cmd.CommandText = " BEGIN TRANSACTION;"
            cmd.ExecuteNonQuery()

            Dim updatecmd As New StringBuilder


            For Each dteTemp As Date In DatesToGenerate
                If IsDate(dteTemp) Then
                    'insert new data at first
                    If dteTemp.Date.Equals(Today().Date) Then
                        ' The DELETE compares day, month and year of log_date with the date
                        ' literal, so it removes every row of that calendar day whatever its time.
                        updatecmd.Append(" DELETE FROM " & TargetTableName)
                        updatecmd.Append(" where datepart(day, log_date) = datepart(day,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst))
                        updatecmd.Append("') and datepart(year, log_date) = datepart(year, '")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "') and datepart(month, log_date)=datepart(month,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "');" & vbNewLine)
                        ' Selecting the source's columns followed by getdate() requires the target
                        ' to have the source's columns in the same order with log_date last.
                        updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT " & SourceTableName & ".*, getdate() ")
                        updatecmd.Append(" from " & SourceTableName & ";")
                    Else
                        updatecmd.Append(" DELETE FROM " & TargetTableName)
                        updatecmd.Append(" where datepart(day, log_date) = datepart(day,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst))
                        updatecmd.Append("') and datepart(year, log_date) = datepart(year, '")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "') and datepart(month, log_date)=datepart(month,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "');" & vbNewLine)

                        ' TargetTableName must be one of these six names: the text appended after
                        ' the Select Case continues the INSERT that one of these branches opened.
                        ' Each branch lists the target's columns in its own order and ends by
                        ' opening a quoted literal with the missed date for log_date.
                        Select Case TargetTableName
                            Case "inventory_hist"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT " & TargetTableName & ".idx, " & TargetTableName & ".item_id, ")
                                updatecmd.Append(TargetTableName & ".item_code, ")
                                updatecmd.Append(TargetTableName & ".uom, ")
                                updatecmd.Append(TargetTableName & ".actual_qty, ")
                                updatecmd.Append(TargetTableName & ".reserve_qty, ")
                                updatecmd.Append(TargetTableName & ".available_qty, ")
                                updatecmd.Append(TargetTableName & ".company_id, '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                            Case "inventory_detail_hist"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT " & TargetTableName & ".idx, " & TargetTableName & ".item_id, ")
                                updatecmd.Append(TargetTableName & ".item_code, ")
                                updatecmd.Append(TargetTableName & ".uom, ")
                                updatecmd.Append(TargetTableName & ".actual_qty, ")
                                updatecmd.Append(TargetTableName & ".reserve_qty, ")
                                updatecmd.Append(TargetTableName & ".available_qty, ")
                                updatecmd.Append(TargetTableName & ".company_id, '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                            Case "item_hit_rank_archive"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT ")
                                updatecmd.Append(TargetTableName & ".item_code, ")
                                updatecmd.Append(TargetTableName & ".item_uom, ")
                                updatecmd.Append(TargetTableName & ".hit, ")
                                updatecmd.Append(TargetTableName & ".accum_qty, ")
                                updatecmd.Append(TargetTableName & ".rank_desc, ")
                                updatecmd.Append(TargetTableName & ".company_id, '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                            Case "item_hitrank_perloc_archive"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT ")
                                updatecmd.Append(TargetTableName & ".item_code, ")
                                updatecmd.Append(TargetTableName & ".item_uom, ")
                                updatecmd.Append(TargetTableName & ".lct_code, ")
                                updatecmd.Append(TargetTableName & ".hit, ")
                                updatecmd.Append(TargetTableName & ".company_id, ")
                                updatecmd.Append(TargetTableName & ".accum_qty, ")
                                updatecmd.Append(TargetTableName & ".rank_desc, '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                            Case "label_format_archive"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT ")
                                updatecmd.Append(TargetTableName & ".label_id, ")
                                updatecmd.Append(TargetTableName & ".print_item_type, ")
                                updatecmd.Append(TargetTableName & ".position_x, ")
                                updatecmd.Append(TargetTableName & ".position_y, ")
                                updatecmd.Append(TargetTableName & ".font_size, ")
                                updatecmd.Append(TargetTableName & ".paper_width, ")
                                updatecmd.Append(TargetTableName & ".paper_height, ")
                                updatecmd.Append(TargetTableName & ".char_limit, ")
                                updatecmd.Append(TargetTableName & ".orientation, ")
                                updatecmd.Append(TargetTableName & ".picture_oid, ")
                                updatecmd.Append(TargetTableName & ".free_text, ")
                                updatecmd.Append(TargetTableName & ".enable_barcode, ")
                                updatecmd.Append(TargetTableName & ".label_name, ")
                                updatecmd.Append(TargetTableName & ".font_type, ")
                                updatecmd.Append(TargetTableName & ".label_type, ")
                                updatecmd.Append(TargetTableName & ".company_id, ")
                                updatecmd.Append(TargetTableName & ".printer_name, ")
                                updatecmd.Append(TargetTableName & ".print_func_type, ")
                                updatecmd.Append(TargetTableName & ".last_modified, ")
                                updatecmd.Append(TargetTableName & ".label_oid, ")
                                updatecmd.Append(TargetTableName & ".paper_source, ")

                                updatecmd.Append(TargetTableName & ".paper_orientation , '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                            Case "location_hit_rank_archive"
                                updatecmd.Append(" INSERT INTO " & TargetTableName & " SELECT ")
                                updatecmd.Append(TargetTableName & ".lct_code, ")
                                updatecmd.Append(TargetTableName & ".hit, ")
                                updatecmd.Append(TargetTableName & ".rank_desc, '")
                                updatecmd.Append(Format(dteTemp, g_dateconst))
                        End Select

                        ' Moving back one day makes the SELECT read the target's rows of the
                        ' previous day. Example: for a missed Tuesday it copies Monday's rows,
                        ' which this same batch may have just created from Sunday's, so the last
                        ' real snapshot is carried forward through every missed day.
                        dteTemp = DateAdd(DateInterval.Day, -1, dteTemp)
                        updatecmd.Append("' from " & TargetTableName & " where datepart(day, log_date) = datepart(day,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst))
                        updatecmd.Append("') and datepart(year, log_date) = datepart(year, '")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "') and datepart(month, log_date)=datepart(month,'")
                        updatecmd.Append(Format(dteTemp, g_dateconst) & "');" & vbNewLine)
                    End If
                End If
                dteTemp = Nothing
            Next

            If updatecmd.ToString.Trim = String.Empty Then
                updatecmd = Nothing
                DatesToGenerate = Nothing
                m_dbConn.Close()
                Return MaintenanceTaskStatus.Success
            End If
            cmd.CommandText = updatecmd.ToString
            ' ExecuteNonQuery returns the rows affected summed over the batch's statements; the
            ' count goes to the event log and only -1 leads to a rollback, so 0 rows still
            ' commits.
            Dim effrows As Integer = cmd.ExecuteNonQuery()
            EventLog.WriteEntry("EStockSchedular Log", "Update Record: " & effrows, EventLogEntryType.Information)
            If effrows = -1 Then
                cmd.CommandText = " ROLLBACK TRANSACTION;"
                cmd.ExecuteNonQuery()
                effrows = 0
                cmd.Dispose()
                updatecmd = Nothing
                DatesToGenerate = Nothing
                m_dbConn.Close()
                Return MaintenanceTaskStatus.FailedAtGenHistRecord
            Else
                ' Only the location archive, which GenerateRecordForHistoryTable runs last, stamps
                ' last_data_archive_time, and it does so in the same batch as the COMMIT so the
                ' stamp is committed together with that table's rows.
                If TargetTableName.Trim.Equals("location_hit_rank_archive") Then
                    cmd.CommandText = "Update chronos_system set last_data_archive_time=getdate();COMMIT TRANSACTION;"
                    cmd.ExecuteNonQuery()
                Else
                    cmd.CommandText = "COMMIT TRANSACTION;"
                    cmd.ExecuteNonQuery()
                End If

                If m_dbConn.State = ConnectionState.Open Then
                    m_dbConn.Close()
                End If

                effrows = 0
                cmd.Dispose()
                updatecmd = Nothing
                DatesToGenerate = Nothing
                m_dbConn.Close()
                Return MaintenanceTaskStatus.Success
            End If

        Catch err As SqlException
            ' Only a SqlException is turned into a status here; msg receives its text for the
            ' caller of ExecuteAllMaintenanceTask.
            msg = err.Message
            Return MaintenanceTaskStatus.FailedAtGenHistRecord
        Finally
            ' Closes the connection on every exit from the Try, including the early returns above.
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
        End Try
    End Function


#End Region


End Class
