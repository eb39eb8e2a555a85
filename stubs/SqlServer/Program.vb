' Stand-in for SQL Server, instance ESTOCKCARD3 on this machine. It answers the SQL Server Browser
' request for the instance on UDP 1434 of the loopback addresses, speaks TDS on a TCP port, and runs
' each statement on a PostgreSQL database through Npgsql after rewriting its T-SQL (TSql.vb). It
' registers itself in the registry as a SQL Server installation does: the service key that the
' ServiceController stand-in reads, and the instance's BackupDirectory.
'   SqlServer.exe --pg <Npgsql connection string> [--schema <T-SQL file>] --backup-dir <folder> [--port <n>]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Npgsql

Public Module Program
    Public Const InstanceName As String = "ESTOCKCARD3"
    Public Const DatabaseName As String = "eStock"
    Public PgConnectionString As String

    Public Function Main(ByVal args As String()) As Integer
        Dim options As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
        Next
        Dim builder As New NpgsqlConnectionStringBuilder(options("--pg"))
        builder.SearchPath = "public,tsql,pg_catalog"
        PgConnectionString = builder.ConnectionString

        Using pg As New NpgsqlConnection(PgConnectionString)
            pg.Open()
            Using cmd As New NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tsql.sql")), pg)
                cmd.ExecuteNonQuery()
            End Using
            If options.ContainsKey("--schema") Then
                For Each statement As String In TSql.SplitStatements(File.ReadAllText(options("--schema")))
                    Using cmd As New NpgsqlCommand(TSql.Rewrite(statement), pg)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End If
        End Using

        Dim listener As New TcpListener(IPAddress.Loopback, If(options.ContainsKey("--port"), CInt(options("--port")), 0))
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        StartThread(Sub() Accept(listener))
        StartThread(Sub() Browse(New IPEndPoint(IPAddress.Loopback, 1434), port))
        If Socket.OSSupportsIPv6 Then
            Try
                Dim listener6 As New TcpListener(IPAddress.IPv6Loopback, port)
                listener6.Start()
                StartThread(Sub() Accept(listener6))
                StartThread(Sub() Browse(New IPEndPoint(IPAddress.IPv6Loopback, 1434), port))
            Catch ex As SocketException
                Console.WriteLine("no IPv6 loopback: " & ex.Message)
            End Try
        End If
        Register(options("--backup-dir"))
        Console.WriteLine("ready: " & InstanceName & " on tcp port " & port)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Sub StartThread(ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>Writes what the service manager and a SQL Server installation hold about the instance.</summary>
    Private Sub Register(ByVal backupDir As String)
        Using service As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\MSSQL$" & InstanceName)
            service.SetValue("DisplayName", "SQL Server (" & InstanceName & ")")
            service.SetValue("ProcessId", Process.GetCurrentProcess().Id, RegistryValueKind.DWord)
        End Using
        Dim instanceId As String = "MSSQL15." & InstanceName
        Using names As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL")
            names.SetValue(InstanceName, instanceId)
        End Using
        Using server As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\" & instanceId & "\MSSQLServer")
            server.SetValue("BackupDirectory", Path.GetFullPath(backupDir))
        End Using
    End Sub

    Private Sub Accept(ByVal listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            StartThread(AddressOf session.Run)
        Loop
    End Sub

    ''' <summary>SQL Server Browser: CLNT_UCAST_INST (4, instance name) is answered with the TCP port.</summary>
    Private Sub Browse(ByVal endpoint As IPEndPoint, ByVal port As Integer)
        Using udp As New UdpClient(endpoint)
            Do
                Dim remote As IPEndPoint = Nothing
                Dim request As Byte() = udp.Receive(remote)
                If request.Length < 2 OrElse request(0) <> 4 Then Continue Do
                Dim name As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                If Not name.Equals(InstanceName, StringComparison.OrdinalIgnoreCase) Then Continue Do
                Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" &
                    InstanceName & ";IsClustered;No;Version;15.0.2000.5;tcp;" & port & ";;")
                Dim response(text.Length + 2) As Byte
                response(0) = 5
                response(1) = CByte(text.Length And &HFF)
                response(2) = CByte(text.Length >> 8)
                text.CopyTo(response, 3)
                udp.Send(response, response.Length, remote)
            Loop
        End Using
    End Sub
End Module
