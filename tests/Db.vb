Imports System.Data.SqlClient

''' <summary>Test data access, through the same SQL Server instance and database as the library.</summary>
Public Module Db
    ''' <summary>
    ''' The connection string comes from the app config entry "eStock", and each helper call opens
    ''' and closes its own connection.
    ''' </summary>
    Public ReadOnly ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("eStock").ConnectionString
    Public ReadOnly TriggerTables As String() = {"alert_trigger_msg_inventory", "alert_trigger_msg_shelf_life", "alert_trigger_msg_reserve"}

    ''' <summary>Runs sql with values bound to @p0, @p1, ...; returns the rows affected.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Integer
        ' The connection and the command are disposed together; Command has already opened the
        ' connection.
        Using connection As New SqlConnection(ConnectionString), cmd As SqlCommand = Command(sql, connection, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' All rows are loaded into the DataTable before the connection closes, so callers can read the
    ''' table after the method returns.
    ''' </summary>
    Public Function Query(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Using connection As New SqlConnection(ConnectionString), cmd As SqlCommand = Command(sql, connection, values)
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Public Sub Clear(ByVal ParamArray tables As String())
        For Each table As String In tables
            ' Table names are concatenated into the SQL rather than bound, so callers pass fixed
            ' names; every row is deleted, one statement per table.
            Exec("delete from " & table)
        Next
    End Sub

    Private Function Command(ByVal sql As String, ByVal connection As SqlConnection, ByVal values As Object()) As SqlCommand
        connection.Open()
        Dim cmd As New SqlCommand(sql, connection)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function
End Module
