' Part of the SQL Server stand-in: one client connection. It speaks TDS 7.4 as SQL Server does to
' SqlClient (PRELOGIN without encryption, LOGIN7, SQL batches, RPC sp_executesql, attention) and runs
' each statement on its own PostgreSQL connection, so a transaction begun in one batch goes on in
' the next. Results come back with SQL Server's types, row counts and errors.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)
    Private Shared ReadOnly Backup As New Regex("^\s*BACKUP\s+DATABASE\s+\[?(\w+)\]?\s+TO\s+DISK\s*=\s*N?'((?:[^']|'')*)'",
                                                RegexOptions.IgnoreCase)

    Private ReadOnly m_client As TcpClient
    Private m_stream As NetworkStream
    Private m_pg As NpgsqlConnection
    Private ReadOnly m_tokens As New MemoryStream
    Private ReadOnly m_out As New BinaryWriter(m_tokens, Encoding.Unicode)

    Public Sub New(ByVal client As TcpClient)
        m_client = client
    End Sub

    Public Sub Run()
        Try
            m_client.NoDelay = True
            m_stream = m_client.GetStream()
            m_pg = New NpgsqlConnection(PgConnectionString)
            m_pg.Open()
            Do
                Dim status As Byte
                Dim type As Integer = -1
                Dim message As Byte() = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                If (status And &H18) <> 0 AndAlso m_pg.FullState = Data.ConnectionState.Open Then
                    ' sp_reset_connection: a pooled connection starts again with no open transaction
                    Using cmd As New NpgsqlCommand("ROLLBACK", m_pg)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                Select Case type
                    Case &H12 : WritePreLogin()
                    ' LOGIN7 is answered with LOGINACK without reading the login record, so any
                    ' user and password get in; SQL Server checks them and refuses a failed login
                    ' with error 18456.
                    Case &H10 : WriteLoginAck()
                    Case &H1 : RunBatch(message)
                    Case &H3 : RunRpc(message)
                    Case &H6 : WriteDone(&HFD, &H20, 0, 0)
                    Case Else
                        WriteError("TDS message type " & type & " is not supported.")
                        WriteDone(&HFD, 2, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("session: " & ex.ToString)
        Finally
            If m_pg IsNot Nothing Then m_pg.Dispose()
            m_client.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            status = header(1)
            Dim payload((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFully(payload) Then Return Nothing
            body.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = m_stream.Read(buffer, offset, buffer.Length - offset)
            If n = 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens written so far as one tabular result message.</summary>
    Private Sub Flush()
        m_out.Flush()
        Dim data As Byte() = m_tokens.ToArray()
        m_tokens.SetLength(0)
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(5) = 51
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            m_stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Login"
    Private Sub WritePreLogin()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT (0: instance ok), THREADID, MARS (0: off)
        Dim options As Byte(,) = {{0, 6}, {1, 1}, {2, 1}, {3, 0}, {4, 1}}
        Dim offset As Integer = 5 * 5 + 1
        For i As Integer = 0 To 4
            m_out.Write(options(i, 0))
            m_out.Write(CByte(offset >> 8)) : m_out.Write(CByte(offset And &HFF))
            m_out.Write(CByte(0)) : m_out.Write(options(i, 1))
            offset += options(i, 1)
        Next
        m_out.Write(CByte(&HFF))
        m_out.Write(New Byte() {15, 0, 7, 208, 0, 0, 2, 0, 0})
    End Sub

    Private Sub WriteLoginAck()
        WriteEnvChange(1, Encoding.Unicode.GetBytes(DatabaseName), Encoding.Unicode.GetBytes("master"), 2)
        WriteEnvChange(7, Collation, New Byte() {}, 1)
        WriteEnvChange(4, Encoding.Unicode.GetBytes(CStr(PacketSize)), Encoding.Unicode.GetBytes(CStr(PacketSize)), 2)
        Dim name As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        m_out.Write(CByte(&HAD))
        m_out.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        m_out.Write(CByte(1))
        m_out.Write(New Byte() {&H74, 0, 0, 4})
        m_out.Write(CByte(name.Length \ 2)) : m_out.Write(name)
        m_out.Write(New Byte() {15, 0, 7, 208})
        WriteDone(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>ENVCHANGE; unit is 2 where the lengths count characters, 1 where they count bytes.</summary>
    Private Sub WriteEnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte(), ByVal unit As Integer)
        m_out.Write(CByte(&HE3))
        m_out.Write(CUShort(3 + newValue.Length + oldValue.Length))
        m_out.Write(type)
        m_out.Write(CByte(newValue.Length \ unit)) : m_out.Write(newValue)
        m_out.Write(CByte(oldValue.Length \ unit)) : m_out.Write(oldValue)
    End Sub
#End Region

#Region "Requests"
    Private Sub RunBatch(ByVal message As Byte())
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        RunStatements(Encoding.Unicode.GetString(message, headers, message.Length - headers), Nothing, False)
    End Sub

    Private Sub RunRpc(ByVal message As Byte())
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength As UShort = reader.ReadUInt16()
        Dim procName As String
        If nameLength = &HFFFF Then
            ' Only procedure id 10 is taken as sp_executesql; other ids and every named procedure
            ' are refused below as not found, where SQL Server runs them, sp_prepare for one.
            procName = If(reader.ReadUInt16() = 10, "sp_executesql", "procedure id")
        Else
            procName = Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2))
        End If
        reader.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(reader)))
        End While
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            WriteError("Could not find stored procedure '" & procName & "'.")
            WriteDone(&HFE, 2, 0, 0)
            Return
        End If
        RunStatements(CStr(values(0).Value), values.Skip(2).ToList(), True)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value.</summary>
    Private Function ReadValue(ByVal reader As BinaryReader) As Object
        Dim type As Byte = reader.ReadByte()
        Select Case type
            Case &HE7 ' NVARCHAR
                Dim maxLength As UShort = reader.ReadUInt16()
                reader.ReadBytes(5)
                If maxLength = &HFFFF Then Return ReadPlp(reader)
                Dim length As UShort = reader.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(reader.ReadBytes(length))
            Case &H26, &H6D, &H6F ' INTN, FLTN, DATETIMN
                reader.ReadByte()
                Dim length As Byte = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = reader.ReadBytes(length)
                Select Case type
                    Case &H26 : Return If(length = 4, CObj(BitConverter.ToInt32(data, 0)), BitConverter.ToInt64(data, 0))
                    Case &H6D : Return BitConverter.ToDouble(data, 0)
                End Select
                Return BaseDate.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0))
        End Select
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
    End Function

    Private Function ReadPlp(ByVal reader As BinaryReader) As Object
        If reader.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = reader.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(reader.ReadBytes(chunk), 0, chunk)
        Loop
        Return Encoding.Unicode.GetString(data.ToArray())
    End Function

    ''' <summary>
    ''' Runs the statements of a batch (or of sp_executesql, in a procedure) one by one; the first
    ''' error ends the batch.
    ''' </summary>
    Private Sub RunStatements(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal inProc As Boolean)
        Dim doneToken As Byte = CByte(If(inProc, &HFF, &HFD))
        Dim status As UShort = 0
        For Each statement As String In TSql.SplitStatements(sql)
            Try
                RunStatement(statement, parameters, doneToken)
            Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidOperationException _
                                       OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is IOException
                WriteError(ex.Message)
                status = 2
                Exit For
            End Try
        Next
        If inProc Then
            m_out.Write(CByte(&H79)) : m_out.Write(0)
            WriteDone(&HFE, status, 0, 0)
        Else
            WriteDone(&HFD, status, 0, 0)
        End If
    End Sub

    Private Sub RunStatement(ByVal statement As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal doneToken As Byte)
        Dim backupMatch As Match = Backup.Match(statement)
        If backupMatch.Success Then
            RunBackup(backupMatch.Groups(1).Value, backupMatch.Groups(2).Value.Replace("''", "'"))
            WriteDone(doneToken, 1, 0, 0)
            Return
        End If
        Using cmd As New NpgsqlCommand(TSql.Rewrite(statement), m_pg)
            If parameters IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(p.Key.TrimStart("@"c), p.Value)
                Next
            End If
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                Dim hasRows As Boolean = reader.FieldCount > 0
                If hasRows Then WriteRows(reader)
                reader.Close()
                Dim done As NpgsqlStatement = reader.Statements(0)
                Select Case done.StatementType
                    Case StatementType.Insert, StatementType.Update, StatementType.Delete
                        WriteDone(doneToken, &H11, 0, CLng(done.Rows))
                    Case Else
                        ' A SELECT ends with DONE_MORE and a row count of 0, where SQL Server with
                        ' NOCOUNT off sets DONE_COUNT and reports the rows selected.
                        WriteDone(doneToken, 1, CUShort(If(hasRows, &HC1, 0)), 0)
                End Select
            End Using
        End Using
    End Sub

    ''' <summary>BACKUP DATABASE: pg_dump writes the database to the path, read as Windows reads it.</summary>
    Private Sub RunBackup(ByVal database As String, ByVal target As String)
        If Not database.Equals(DatabaseName, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Database '" & database & "' does not exist.")
        End If
        Dim pg As New NpgsqlConnectionStringBuilder(PgConnectionString)
        ' The file is pg_dump's plain SQL script, not SQL Server's backup format, so RESTORE
        ' DATABASE cannot read it; the regex takes only database and path, so WITH options such as
        ' INIT have no effect.
        Dim start As New ProcessStartInfo("pg_dump", String.Format("-h {0} -p {1} -U {2} -f ""{3}"" {4}",
            pg.Host, pg.Port, pg.Username, target.Replace("\"c, "/"c), pg.Database))
        start.UseShellExecute = False
        start.RedirectStandardError = True
        Using dump As Process = Process.Start(start)
            Dim errors As String = dump.StandardError.ReadToEnd()
            dump.WaitForExit()
            If dump.ExitCode <> 0 Then
                Throw New IOException("Cannot open backup device '" & target & "'. " & errors)
            End If
        End Using
    End Sub
#End Region

#Region "Results"
    Private Enum Kind
        Int32
        Int64
        Float
        DateTime
        Text
    End Enum

    Private Sub WriteRows(ByVal reader As NpgsqlDataReader)
        Dim kinds(reader.FieldCount - 1) As Kind
        m_out.Write(CByte(&H81))
        m_out.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            kinds(i) = KindOf(reader.GetFieldType(i))
            m_out.Write(0) ' user type
            m_out.Write(CUShort(1)) ' nullable
            Select Case kinds(i)
                Case Kind.Int32 : m_out.Write(New Byte() {&H26, 4})
                Case Kind.Int64 : m_out.Write(New Byte() {&H26, 8})
                Case Kind.Float : m_out.Write(New Byte() {&H6D, 8})
                Case Kind.DateTime : m_out.Write(New Byte() {&H6F, 8})
                Case Kind.Text
                    m_out.Write(CByte(&HE7)) : m_out.Write(UShort.MaxValue) : m_out.Write(Collation)
            End Select
            Dim name As String = reader.GetName(i)
            m_out.Write(CByte(name.Length)) : m_out.Write(Encoding.Unicode.GetBytes(name))
        Next
        While reader.Read()
            m_out.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                WriteValue(kinds(i), reader.GetValue(i))
            Next
        End While
    End Sub

    Private Shared Function KindOf(ByVal type As Type) As Kind
        If type Is GetType(Integer) Then Return Kind.Int32
        If type Is GetType(Long) Then Return Kind.Int64
        ' Decimal goes out as an 8-byte float, where SQL Server sends decimal with its precision
        ' and scale, so values past about 15 significant digits come back rounded.
        If type Is GetType(Double) OrElse type Is GetType(Single) OrElse type Is GetType(Decimal) Then Return Kind.Float
        If type Is GetType(Date) Then Return Kind.DateTime
        ' Any other type, bool and byte arrays included, goes as nvarchar(max) text in invariant
        ' form, where SQL Server sends bit and varbinary; a byte array arrives as the text
        ' System.Byte[].
        Return Kind.Text
    End Function

    Private Sub WriteValue(ByVal kind As Kind, ByVal value As Object)
        If kind = Kind.Text Then
            If value Is DBNull.Value Then
                m_out.Write(ULong.MaxValue)
                Return
            End If
            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            m_out.Write(CULng(text.Length))
            If text.Length > 0 Then m_out.Write(text.Length) : m_out.Write(text)
            m_out.Write(0)
            Return
        End If
        If value Is DBNull.Value Then
            m_out.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case Kind.Int32 : m_out.Write(CByte(4)) : m_out.Write(Convert.ToInt32(value))
            Case Kind.Int64 : m_out.Write(CByte(8)) : m_out.Write(Convert.ToInt64(value))
            Case Kind.Float : m_out.Write(CByte(8)) : m_out.Write(Convert.ToDouble(value))
            Case Kind.DateTime
                Dim d As Date = CDate(value)
                Dim days As Integer = (d.Date - BaseDate).Days
                Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                m_out.Write(CByte(8)) : m_out.Write(days) : m_out.Write(CUInt(ticks))
        End Select
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal rows As Long)
        m_out.Write(token)
        m_out.Write(status)
        m_out.Write(command)
        m_out.Write(rows)
    End Sub

    Private Sub WriteError(ByVal message As String)
        Dim server As String = Environment.MachineName & "\" & InstanceName
        m_out.Write(CByte(&HAA))
        m_out.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every error carries number 50000, state 1 and class 16, where SQL Server sends the
        ' error's own number, such as 2627 for a duplicate key, so SqlException.Number only ever
        ' reads 50000.
        m_out.Write(50000)
        m_out.Write(CByte(1))
        m_out.Write(CByte(16))
        m_out.Write(CUShort(message.Length)) : m_out.Write(Encoding.Unicode.GetBytes(message))
        m_out.Write(CByte(server.Length)) : m_out.Write(Encoding.Unicode.GetBytes(server))
        m_out.Write(CByte(0))
        m_out.Write(1)
    End Sub
#End Region
End Class
