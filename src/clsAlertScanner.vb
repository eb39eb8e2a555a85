' Finds alert events in the stock, shelf-life and reservation data of a SQL Server database,
' stores each hit as a row in one of three message tables, and emails the unsent rows as HTML
' reports. ScanAlertEvents writes the hits, and IsTodayEventScanned reports whether today already
' has rows. GetScanDateTime and IsEmailMsgEnable read single settings from alert_configuration.
' SendAlertMsgToMailBox loads the SMTP settings through ReadEmailConfiguration, gets one body per
' recipient and day from ConstructEmailMsgBody, sends each one, and marks the rows it contained as
' sent through UpdateEmailSentStatus. All methods share one connection and one set of scratch
' adapter, DataSet and StringBuilder fields, so calls on one instance must not overlap.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Mail
Imports System.Text

Imports System.Configuration
Imports System.Text.UTF8Encoding
Imports System.IO
Imports Microsoft.VisualBasic.DateAndTime

''' <summary>
''' Keeps its connection, SMTP settings and RSA key values as instance fields, so each instance
''' carries its own state. Most database and mail methods write a failure to the Windows event log
''' under the source "EStockCardAlertService Log". They then return False, a default or empty value,
''' or Nothing rather than rethrowing, so callers learn of failure only from the return value.
''' </summary>
Public Class clsAlertScanner
    ''' <summary>
    ''' The ?. operator leaves the connection string as Nothing when the "eStock" entry is missing
    ''' from the configuration file, so that problem first shows up at Open, inside each method's
    ''' Try. Every database method opens this one connection when it is closed and closes it again
    ''' before returning, on both the success and the failure paths.
    ''' </summary>
    Public m_dbConn As New System.Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("eStock")?.ConnectionString)
    Public g_SQLServerServiceName As String = "SQL Server (ESTOCKCARD3)"
    ''' <summary>
    ''' Scratch DataSet that Get_Alert_Configuration_Info, IsEmailMsgEnable, IsTodayEventScanned,
    ''' GetEmailAlertMsgByCompanyUser and GetDistinctEmailAddressTable each reassign. A returned
    ''' DataSet is whatever object this field holds at that moment, and the next such call points
    ''' the field at a new object instead of clearing the old one.
    ''' </summary>
    Private m_dstemp As DataSet
    ''' <summary>
    ''' Shared adapter. The select methods replace it with a new adapter and fill through it.
    ''' ScanAlertEvents and UpdateEmailSentStatus only hang a command on whatever adapter the field
    ''' holds and run that command with ExecuteNonQuery, so no adapter Fill or Update takes part in
    ''' their writes.
    ''' </summary>
    Private m_sqlAdapter As New System.Data.SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Reused to assemble SQL text. It is replaced with a new builder before each command is built,
    ''' so no text carries over from one command to the next.
    ''' </summary>
    Private m_strbuilderSQL As StringBuilder
    Private m_arrMasterData As New ArrayList
    ''' <summary>
    ''' Used both to show dates in the emails and to build the date literal in IsTodayEventScanned.
    ''' In .NET custom formats the slash is replaced by the current culture's date separator, so the
    ''' exact text produced depends on the machine's regional settings.
    ''' </summary>
    Public g_dateconst As String = "yyyy/MM/dd"
    ''' <summary>
    ''' Adds 24-hour time to the date pattern. It is used for the Trigger Datetime column of all
    ''' three email tables.
    ''' </summary>
    Public g_datetimeconst As String = g_dateconst + " HH:mm:ss"

    ''' <summary>
    ''' Default SMTP settings. ReadEmailConfiguration overwrites all six of these fields from the
    ''' first alert_configuration row before SendAlertMsgToMailBox sends anything. The port stays a
    ''' string until CInt converts it when each SmtpClient is created.
    ''' </summary>
    Private m_strPort As String = "2525"
    Private m_strSMTP As String = "mail.alerts.example"
    Private m_strSenderEmailAddress As String = "alert@alerts.example"
    Private m_strEmailSubject As String = "Chronos e-StockCard Alert Events"
    Private m_strSenderDisplayName As String = "Chronos e-StockCard Alert Manager"
    Private m_strUserID As String = "alert@alerts.example"
    ''' <summary>
    ''' ReadEmailConfiguration replaces this with the decrypted password column before any message
    ''' is sent. The SMTP credential takes whatever this field holds at send time.
    ''' </summary>
    Private m_strpwd As String = DecryptRSA("")

    #Region "Properties"
    ''' <summary>
    ''' RSA Parameter for encryption and decryption password
    ''' </summary>
    Public g_D_RSA_Parameter As Byte() = New Byte() {80, 220, 145, 97, 190, 193, 241, 193, 57, 5, 53, 172, 167, 110, 87, 200, 172, 12, 8, 60, 124, 134, 53, 1, 32, 229, 188, 233, 53, 16, 38, 151, 251, 77, 255, 141, 208, 194, 137, 214, 206, 156, 29, 136, 29, 44, 231, 92, 114, 8, 199, 110, 240, 87, 198, 190, 152, 179, 24, 183, 235, 149, 87, 163, 203, 230, 71, 68, 96, 108, 156, 199, 20, 183, 110, 206, 153, 89, 174, 222, 77, 229, 140, 150, 125, 38, 136, 214, 204, 38, 70, 21, 181, 147, 185, 16, 188, 195, 54, 138, 137, 62, 187, 110, 144, 21, 40, 110, 252, 206, 84, 157, 250, 235, 126, 126, 174, 185, 243, 247, 167, 64, 1, 120, 251, 138, 176, 249}
    ''' <summary>
    ''' Together with the field above, these eight arrays form the RSA parameter set: modulus,
    ''' public exponent, private exponent, the two primes and their CRT values. EncryptRSA and
    ''' DecryptRSA both import this set. A stored password decrypts only under exactly these values,
    ''' so changing any one of them makes the existing ciphertext in alert_configuration unreadable.
    ''' </summary>
    Public g_DP_RSA_Parameter As Byte() = New Byte() {80, 214, 134, 246, 187, 11, 36, 22, 67, 253, 84, 217, 231, 17, 191, 30, 100, 117, 248, 159, 3, 2, 158, 18, 214, 129, 35, 47, 38, 118, 0, 236, 75, 72, 166, 74, 194, 129, 231, 89, 91, 227, 224, 154, 72, 191, 131, 1, 127, 235, 197, 188, 232, 43, 236, 243, 79, 96, 118, 170, 138, 134, 200, 229}
    Public g_DQ_RSA_Parameter As Byte() = New Byte() {159, 196, 187, 251, 247, 162, 202, 65, 174, 95, 126, 67, 175, 35, 137, 149, 92, 237, 146, 133, 166, 232, 17, 147, 127, 134, 197, 162, 191, 23, 112, 83, 125, 156, 239, 147, 70, 72, 0, 253, 178, 16, 18, 64, 149, 229, 171, 44, 13, 164, 43, 125, 192, 6, 194, 36, 165, 135, 88, 149, 105, 26, 28, 19}
    Public g_InverseQ_RSA_Parameter As Byte() = New Byte() {193, 223, 104, 176, 74, 35, 130, 180, 39, 199, 146, 199, 96, 76, 108, 190, 66, 191, 205, 209, 58, 206, 255, 63, 178, 129, 189, 103, 151, 164, 96, 173, 243, 39, 247, 82, 108, 118, 246, 173, 135, 216, 242, 199, 220, 172, 229, 78, 4, 75, 220, 70, 172, 10, 198, 92, 100, 222, 252, 74, 75, 57, 197, 55}
    Public g_Modulus_RSA_Parameter As Byte() = New Byte() {158, 59, 253, 161, 255, 63, 159, 166, 142, 194, 126, 203, 136, 144, 157, 147, 245, 234, 94, 189, 228, 234, 95, 56, 208, 225, 223, 199, 224, 242, 31, 177, 64, 153, 21, 10, 197, 199, 143, 251, 106, 200, 174, 189, 115, 80, 175, 84, 92, 73, 45, 151, 231, 135, 165, 249, 64, 254, 70, 147, 100, 19, 65, 174, 224, 220, 95, 119, 172, 183, 117, 253, 163, 34, 89, 98, 117, 171, 17, 3, 246, 114, 196, 44, 38, 143, 165, 117, 252, 211, 52, 13, 112, 200, 155, 144, 104, 236, 26, 221, 117, 207, 229, 222, 138, 175, 201, 55, 103, 218, 186, 199, 52, 47, 183, 171, 43, 107, 41, 50, 251, 203, 62, 184, 105, 193, 9, 131}
    Public g_P_RSA_Parameter As Byte() = New Byte() {206, 236, 151, 29, 104, 24, 181, 90, 81, 247, 99, 176, 206, 248, 228, 136, 220, 25, 12, 66, 38, 8, 38, 94, 188, 19, 229, 1, 139, 216, 91, 197, 176, 91, 216, 81, 153, 50, 220, 211, 165, 200, 110, 114, 220, 44, 18, 135, 39, 71, 50, 192, 55, 113, 27, 163, 157, 53, 149, 138, 226, 186, 8, 77}
    Public g_Q_RSA_Parameter As Byte() = New Byte() {195, 195, 49, 222, 241, 210, 116, 51, 172, 200, 115, 19, 96, 98, 192, 166, 53, 87, 141, 47, 71, 189, 57, 160, 241, 11, 92, 253, 44, 193, 185, 77, 116, 119, 2, 143, 198, 237, 0, 3, 78, 186, 44, 237, 47, 165, 223, 8, 0, 108, 24, 224, 218, 148, 61, 66, 185, 21, 43, 129, 103, 59, 65, 15}
    Public g_Exponent_RSA_Parameter As Byte() = New Byte() {1, 0, 1}
#End Region

#Region "Function to Encrypt and Decrypt Password"


    ''' <summary>
    ''' Function to Encrypt Password Using RSA encryption
    ''' </summary>
    Public Function EncryptRSA(ByVal strUnicodeString As String) As String
        Dim byteUnicodeString() As Byte             'Byte array to save ascii code
        Dim utf8 = New System.Text.UTF8Encoding()   'To convert string to unicode number
        Dim objRSACryptoService As RSACryptoServiceProvider     'Object to encrypt and decrypt
        Dim objRSAParameters As RSAParameters        'Object to save each decimal number into array

        Try
            ' UTF-8 turns the text into bytes, and a non-ASCII character takes two to four bytes
            ' that count against the limit of one RSA block. Text too long for the key makes
            ' Encrypt throw, and the method then returns String.Empty.
            byteUnicodeString = utf8.GetBytes(strUnicodeString)                                    'Convert string into unicode number, each number stored in byteUnicodeString array
            ' A new provider is made for each call, so nothing carries over between calls.
            ' ImportParameters below loads the fixed key so that the output decrypts with
            ' DecryptRSA.
            objRSACryptoService = New RSACryptoServiceProvider()     'Declare encyption/decryption object

            'assign value into object
            objRSAParameters = New RSAParameters
            ' Every member of the parameter set is filled, so the provider holds the private key
            ' as well as the public one. DecryptRSA repeats the same assignments, and the two
            ' lists must stay identical.
            objRSAParameters.D = g_D_RSA_Parameter
            objRSAParameters.DP = g_DP_RSA_Parameter
            objRSAParameters.DQ = g_DQ_RSA_Parameter
            objRSAParameters.InverseQ = g_InverseQ_RSA_Parameter
            objRSAParameters.Modulus = g_Modulus_RSA_Parameter
            objRSAParameters.P = g_P_RSA_Parameter
            objRSAParameters.Q = g_Q_RSA_Parameter
            objRSAParameters.Exponent = g_Exponent_RSA_Parameter
            'Load all parameter into RSACryptoServiceProvider
            objRSACryptoService.ImportParameters(objRSAParameters)

            Dim strEncryptedValue As String = ""

            'Check if os version is more than or equal to XP
            If IsOSVersionWindowXPandAfter() = True Then
                'Support on Window Vista and Window 7 and above using SHA
                Dim toEncryptedArray() As Byte
                ' In RSACryptoServiceProvider.Encrypt, True selects OAEP padding. That padding is
                ' randomised, so encrypting the same password twice gives different Base64 text.
                ' To compare stored passwords, decrypt them; do not match the ciphertext.
                toEncryptedArray = objRSACryptoService.Encrypt(byteUnicodeString, True)
                strEncryptedValue = System.Convert.ToBase64String(toEncryptedArray, 0, toEncryptedArray.Length)
            Else
                'Support on Window Xp using SHA1
                Dim toEncryptedArray() As Byte
                ' False selects PKCS#1 v1.5 padding. Ciphertext made on this branch does not
                ' decrypt on the OAEP branch of DecryptRSA, and the reverse also holds. Both
                ' methods call the same version check, so they agree only on machines on the same
                ' side of it.
                toEncryptedArray = objRSACryptoService.Encrypt(byteUnicodeString, False)
                strEncryptedValue = System.Convert.ToBase64String(toEncryptedArray, 0, toEncryptedArray.Length)
            End If

            Return strEncryptedValue
        Catch ex As Exception
            ' Every failure, whether an oversize input or a bad key, becomes String.Empty and
            ' nothing is logged. A caller that must detect failure has to test for an empty
            ' result.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Function to decrypt password
    ''' </summary>
    Public Function DecryptRSA(ByVal strRSABase64String As String) As String
        Dim objRSACryptoService As RSACryptoServiceProvider     'Object to encrypt and decrypt
        Dim objRSAParameters As RSAParameters        'Object to save each decimal number into array

        Try
            Dim byteArrayRSABase64String As Byte()
            ' Input that is not valid Base64 raises FormatException here, and the method returns
            ' String.Empty.
            byteArrayRSABase64String = System.Convert.FromBase64String(strRSABase64String)         'Convert Encrypted password into array of Base64 String

            objRSACryptoService = New RSACryptoServiceProvider()

            'assign value into object
            objRSAParameters = New RSAParameters
            ' Loads the same parameter set as EncryptRSA. Decryption needs the private values D,
            ' P, Q and the CRT values, which is why the fields hold all of them.
            objRSAParameters.D = g_D_RSA_Parameter
            objRSAParameters.DP = g_DP_RSA_Parameter
            objRSAParameters.DQ = g_DQ_RSA_Parameter
            objRSAParameters.InverseQ = g_InverseQ_RSA_Parameter
            objRSAParameters.Modulus = g_Modulus_RSA_Parameter
            objRSAParameters.P = g_P_RSA_Parameter
            objRSAParameters.Q = g_Q_RSA_Parameter
            objRSAParameters.Exponent = g_Exponent_RSA_Parameter

            'Load all parameter into RSACryptoServiceProvider
            objRSACryptoService.ImportParameters(objRSAParameters)

            Dim strCleared As String = ""

            'Check if os version is more than or equal to XP
            If IsOSVersionWindowXPandAfter() = True Then
                'Support on Window Vista and Window 7 and above using SHA
                Dim arrayDecrypted() As Byte
                ' The padding flag must match the one used when the value was encrypted. A
                ' mismatch, or ciphertext made under another key, throws CryptographicException
                ' and ends in String.Empty.
                arrayDecrypted = objRSACryptoService.Decrypt(byteArrayRSABase64String, True)
                Dim utf8 As New System.Text.UTF8Encoding()
                ' Reads the plaintext bytes back as UTF-8, the same encoding EncryptRSA used to
                ' produce them.
                strCleared = utf8.GetString(arrayDecrypted)
            Else
                'Support on Window Xp using SHA1
                Dim arrayDecrypted() As Byte
                arrayDecrypted = objRSACryptoService.Decrypt(byteArrayRSABase64String, False)
                Dim utf8 As New System.Text.UTF8Encoding()
                strCleared = utf8.GetString(arrayDecrypted)
            End If

            Return strCleared
        Catch ex As Exception
            ' Errors are dropped without logging. ReadEmailConfiguration passes whatever comes
            ' back straight into the SMTP credential.
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Function to check window XP and after
    ''' return TRUE if ver is larger than or equal to XP
    ''' return FALSE if ver is Win2000
    ''' </summary>
    Public Function IsOSVersionWindowXPandAfter() As Boolean
        ' Picks the RSA padding mode for EncryptRSA and DecryptRSA from the Windows version the
        ' process runs on.
        Dim os As OperatingSystem = Environment.OSVersion
        Dim servicePack As String = "Unknown"
        Select Case os.Platform
            Case PlatformID.Win32NT
                With os.Version
                    ' Worked cases by Major.Minor: 6.1 reaches the outer Case Else and returns
                    ' True; 5.0 returns False; 5.1 and 5.2 return True; major 5 with any other
                    ' minor also returns True; majors 0 to 4 return False.
                    Select Case .Major
                        Case 0, 1, 2
                            Return False    'Win95
                        Case 3
                            servicePack = "Windows NT 3.51"
                            Return False    'wind NT 3.51
                        Case 4
                            servicePack = "Windows NT 4.0"
                            Return False    'win95
                        Case 5
                            Select Case .Minor
                                Case 0
                                    servicePack = "Windows 2000"
                                    Return False    'Win2000
                                Case 1
                                    servicePack = "Windows XP"
                                    Return True 'winXP
                                Case 2
                                    servicePack = "Windows Server 2003"
                                    Return True 'server2003
                                Case Else
                                    Return True
                            End Select
                        Case Else
                            Return True             'winVista and further
                    End Select
                End With
            ' The listed non-NT platforms return False. Any unlisted platform, Unix for example,
            ' also returns False through the Return after the Select.
            Case PlatformID.Win32Windows, PlatformID.Win32S, PlatformID.WinCE
                Return False
        End Select
        Return False
    End Function

#End Region

#Region "Function for Alert Scanning"
    ''' <summary>
    ''' Function to obtain shelf life scanning hour of day
    ''' </summary>
    Public Function GetScanDateTime() As Date
        ' Reads scan_time from the first alert_configuration row only; any further rows are
        ' ignored.
        Try
            Dim dsAlertConfig As New DataSet
            Dim dtScanDateTime As Date

            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_sqlAdapter.SelectCommand = New SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandText = "SELECT scan_time from alert_configuration;"
            ' Fill adds Tables(0) even when the query returns no rows, so the row-count check
            ' below runs instead of failing on a missing table.
            m_sqlAdapter.Fill(dsAlertConfig)
            m_sqlAdapter.Dispose()

            ' Closed before the result is read, because a filled DataSet is disconnected and needs
            ' no open connection.
            m_dbConn.Close()
            If dsAlertConfig.Tables(0).Rows.Count = 0 Then
                ' Exit Function returns the default Date, which is the same value the Catch
                ' returns through Nothing. An empty table and a failure therefore look the same to
                ' the caller.
                Exit Function
            Else
                ' CDate throws on NULL or on a value it cannot convert, and that exception lands
                ' in the Catch below.
                dtScanDateTime = CDate(dsAlertConfig.Tables(0).Rows(0)("scan_time"))
            End If

            Return dtScanDateTime
        Catch ex As Exception
            ' If the failure came after Open, the connection is still open. Closing it here leaves
            ' the shared connection closed for the next method, which opens it only when it is
            ' closed.
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Get Scanning Time Exception." & ex.ToString, EventLogEntryType.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Function to retrieve Alert Configuration Setup
    ''' </summary>
    Public Function Get_Alert_Configuration_Info() As DataSet
        ' Loads every column of alert_configuration into a table of that name.
        ' ReadEmailConfiguration reads only the first row of it.
        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_dstemp = New DataSet
            m_strbuilderSQL = New StringBuilder
            m_strbuilderSQL.Append("Select * from alert_configuration;")

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.Fill(m_dstemp, "alert_configuration")
            m_sqlAdapter.Dispose()

            m_dbConn.Close()
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Get Alert Configuration Exception." & ex.ToString, EventLogEntryType.Error)
            ' The shared m_dstemp is returned even after a failure, so callers check the table and
            ' row counts instead of expecting an exception.
            Return m_dstemp
        End Try

        Return m_dstemp
    End Function


    ''' <summary>
    ''' Function to Scan Alert Events
    ''' </summary>
    Public Function ScanAlertEvents() As Boolean
        ' Runs six INSERT ... SELECT statements in a fixed order on one open connection. Each
        ' copies the current matches for one event code into a message table. Nothing here removes
        ' earlier rows, so a second call on the same day stores every hit again;
        ' IsTodayEventScanned is the check for rows already written today.
        Try
            ScanAlertEvents = False
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            'Scan alert E001 for Max Level (Inventory)
            m_strbuilderSQL = New StringBuilder
            ' E001 takes items listed in alert_item_filter for an active E001 alert whose on-hand
            ' quantity is at or above item_max_level. The WHERE comparison is false on NULL, so
            ' items with no inventory or item_sub row drop out despite the left joins. Example:
            ' with a max of 100, an actual_qty of 100 or 120 inserts a row and 99 does not.
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_inventory (alert_id, event_code, event_desc,item_code,item_desc,")
            m_strbuilderSQL.Append(" uom, item_max_level, item_reorder_level, item_min_level, current_qty, trigger_datetime, company_id)")
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, '¡Ý Max', c.item_code, c.item_desc, c.uom,")
            m_strbuilderSQL.Append(" d.item_max_level, d.item_reorder_level, d.item_min_level, e.actual_qty, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a left join alert_item_filter b on b.alert_id = a.alert_id")
            m_strbuilderSQL.Append(" left join item_master c on c.id = b.item_id left join item_sub d on d.item_id = c.id")
            m_strbuilderSQL.Append(" left join inventory e on e.item_id = c.id and e.uom = c.uom where a.activate=1")
            m_strbuilderSQL.Append(" and a.event_code ='E001' and e.actual_qty >= d.item_max_level;")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            ' The statements run without a transaction. If a later one throws, the rows earlier
            ' ones inserted stay in place and the method returns False.
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            'Scan alert E002 for Reorder Level (Inventory)
            m_strbuilderSQL = New StringBuilder
            ' E002 uses the same joins and compares against the reorder level instead. Example:
            ' with a reorder level of 20, quantities of 20 or 5 qualify. An item can match both
            ' E002 and E003 when both alerts are active, and it gets one row per alert.
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_inventory (alert_id, event_code, event_desc,item_code,item_desc,")
            m_strbuilderSQL.Append(" uom, item_max_level, item_reorder_level, item_min_level, current_qty, trigger_datetime, company_id)")
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, '¡Ü Reorder', c.item_code, c.item_desc, c.uom,")
            m_strbuilderSQL.Append(" d.item_max_level, d.item_reorder_level, d.item_min_level, e.actual_qty, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a left join alert_item_filter b on b.alert_id = a.alert_id")
            m_strbuilderSQL.Append(" left join item_master c on c.id = b.item_id left join item_sub d on d.item_id = c.id")
            m_strbuilderSQL.Append(" left join inventory e on e.item_id = c.id and e.uom = c.uom where a.activate=1 and a.event_code ='E002'")
            m_strbuilderSQL.Append(" and e.actual_qty <= d.item_reorder_level;")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            'Scan alert E003 for Min (Inventory)
            m_strbuilderSQL = New StringBuilder
            ' E003 compares against item_min_level. Example: with a min of 10, a quantity of 10
            ' qualifies and 11 does not.
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_inventory (alert_id, event_code, event_desc,item_code,item_desc,")
            m_strbuilderSQL.Append(" uom, item_max_level, item_reorder_level, item_min_level, current_qty, trigger_datetime, company_id)")
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, '¡Ü Min', c.item_code, c.item_desc, c.uom,")
            m_strbuilderSQL.Append(" d.item_max_level, d.item_reorder_level, d.item_min_level, e.actual_qty, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a left join alert_item_filter b on b.alert_id = a.alert_id")
            m_strbuilderSQL.Append(" left join item_master c on c.id = b.item_id left join item_sub d on d.item_id = c.id")
            m_strbuilderSQL.Append(" left join inventory e on e.item_id = c.id and e.uom = c.uom where a.activate=1 and a.event_code ='E003'")
            m_strbuilderSQL.Append(" and e.actual_qty <= d.item_min_level;")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            ' --------------------------------------- SHELFLIFE MODULE -------------------------------------
            'Scan E004 for Remaining Life Az % (Shelf Life)
            m_strbuilderSQL = New StringBuilder
            ' E004 joins stock to storage by serial number and to alert_item_filter by item code,
            ' within the alert's company. The event text embeds parameter1 from alert_parameter.
            ' Each scalar subquery must return at most one row per alert and company, or SQL
            ' Server raises an error and the method returns False.
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_shelf_life (alert_id, event_code, event_desc, item_code, item_desc, serial_no,")
            m_strbuilderSQL.Append(" qty, uom, lct_code, expiry_date, balance_shelflife, trigger_datetime, company_id)")
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, 'Remaining Shelf Life ¡Ü ' + cast((select parameter1 from alert_parameter where alert_id = a.alert_id and company_id = a.company_id) as varchar) + '%',")
            m_strbuilderSQL.Append(" b.item_code, b.item_desc, b.serial_no, b.qty, b.uom, c.lct_code, b.expiry_date, datediff(day, getdate(), b.expiry_date) as balance_shelflife, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a, stock b, storage c, alert_item_filter d")
            m_strbuilderSQL.Append(" where a.activate=1 and a.event_code ='E004'")
            m_strbuilderSQL.Append(" and a.alert_id = d.alert_id and a.company_id = d.company_id and d.item_code = b.item_code")
            m_strbuilderSQL.Append(" and b.serial_no = c.serial_no and a.company_id = b.company_id")
            ' Zero-quantity stock is skipped, and only stock expiring today or later qualifies.
            ' E005 below takes the negative side of the same datediff, so no stock row is reported
            ' by both events.
            m_strbuilderSQL.Append(" and b.qty <> 0 and datediff(day, getdate(), b.expiry_date)>= 0")
            m_strbuilderSQL.Append(" and ( ")      'The % equation is based on the produced date. Incase the data imported the produce date is just a foundation date.
            ' Percent remaining is days left divided by days from produce_date to expiry_date,
            ' times 100, and it must be at or below parameter1. Example: a 100-day life with 20
            ' days left gives 20, which qualifies with parameter1 25 but not with 15.
            m_strbuilderSQL.Append(" (( cast(datediff(day, getdate(), b.expiry_date) as float)/ nullif(cast(datediff(day, b.produce_date, b.expiry_date)as float ), 0)) * 100)<=")
            m_strbuilderSQL.Append(" cast((select parameter1 from alert_parameter where alert_id = a.alert_id and company_id = a.company_id) as float)")
            ' nullif turns a zero-day life into NULL, so the division cannot fail. This OR branch
            ' then includes such stock however many days remain.
            m_strbuilderSQL.Append(" or datediff(day, b.produce_date, b.expiry_date) =0 );")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            'Scan alert E005 for Already Expired (Shelf Life)
            m_strbuilderSQL = New StringBuilder
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_shelf_life (alert_id, event_code, event_desc, item_code, item_desc, serial_no,")
            m_strbuilderSQL.Append(" qty, uom, lct_code, expiry_date, balance_shelflife, trigger_datetime, company_id)")
            ' E005 has no alert_item_filter join: every nonzero stock row of the alert's company
            ' that is past expiry qualifies. Example: an expiry one day ago gives a datediff of
            ' -1, and -1 is stored as balance_shelflife.
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, 'Already Expired', b.item_code, b.item_desc, b.serial_no,")
            m_strbuilderSQL.Append(" b.qty, b.uom, c.lct_code, b.expiry_date, datediff(day, getdate(), b.expiry_date) as balance_shelflife, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a, stock b, storage c where a.activate=1 and a.event_code ='E005'")
            m_strbuilderSQL.Append(" and b.serial_no = c.serial_no and a.company_id = b.company_id")
            m_strbuilderSQL.Append(" and b.qty <> 0 and datediff(day, getdate(), b.expiry_date)<0;")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            'Scan E006 for Item Locked afters a period (Item Locked)
            m_strbuilderSQL = New StringBuilder
            ' E006 takes reservation details with status_id 5 whose header was created at least
            ' parameter1 days ago. The quantity stored is the reserved amount not yet released.
            m_strbuilderSQL.Append(" insert into alert_trigger_msg_reserve ( alert_id, event_code, event_desc, item_code, item_desc, serial_no,")
            m_strbuilderSQL.Append(" qty, uom, lct_code, reserve_date, duration, trigger_datetime, company_id)")
            m_strbuilderSQL.Append(" select a.alert_id, a.event_code, 'Item Locked ¡Ý ' + cast((select parameter1 from alert_parameter where alert_id = a.alert_id and company_id = a.company_id) as varchar) + ' days', c.item_code, c.item_desc, c.serial_no,")
            m_strbuilderSQL.Append(" (c.reserve_qty - release_qty) as qty, c.uom, c.lct_code, b.create_datetime as reserve_date,")
            m_strbuilderSQL.Append(" datediff(day, b.create_datetime, getdate()) as duration, getdate(), a.company_id")
            m_strbuilderSQL.Append(" from alert_sel_event a, stock_reserve b, stock_reserve_detail c where a.activate=1 and a.event_code ='E006'")
            m_strbuilderSQL.Append(" and b.txn_no = c.txn_no and a.company_id = b.company_id and c.status_id =5")
            ' Example: a header created 10 days ago qualifies when parameter1 is 7, and 10 is
            ' stored as duration.
            m_strbuilderSQL.Append(" and datediff(day, b.create_datetime, getdate()) >= cast((select parameter1 from alert_parameter where alert_id = a.alert_id and company_id = a.company_id) as float)")

            m_sqlAdapter.InsertCommand = New SqlClient.SqlCommand
            m_sqlAdapter.InsertCommand.Connection = m_dbConn
            m_sqlAdapter.InsertCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.InsertCommand.ExecuteNonQuery()

            ' The adapter is disposed only on this success path; the connection is closed on both
            ' paths.
            m_sqlAdapter.Dispose()
            m_dbConn.Close()

            Return True
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Scan Alert Events Exception." & ex.ToString, EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function to Check Enable Email Sending Alert Events
    ''' </summary>
    Public Function IsEmailMsgEnable() As Boolean
        ' Reads enable_email_sent from the first alert_configuration row. A missing row and any
        ' failure both return False, so email stays off unless the flag is present and true.
        Try
            Dim bolEnableEmail As Boolean = False
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_dstemp = New DataSet

            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandText = "Select enable_email_sent from alert_configuration;"
            m_sqlAdapter.Fill(m_dstemp, "alert_configuration")
            m_sqlAdapter.Dispose()

            m_dbConn.Close()
            If m_dstemp.Tables(0).Rows.Count = 0 Then
                Return False
            Else
                ' CBool takes the Boolean of a bit column, and numbers too, with nonzero meaning
                ' true. DBNull throws and comes back through the Catch as False.
                bolEnableEmail = CBool(m_dstemp.Tables(0).Rows(0)("enable_email_sent"))
            End If

            Return bolEnableEmail
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Check Enable Email Sending Exception." & ex.ToString, EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function to check today event has been scanned  into db
    ''' </summary>
    Public Function IsTodayEventScanned() As Boolean
        ' Answers whether any of the three message tables already holds a row triggered on today's
        ' date.
        Try
            Dim bolResult As Boolean = False
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_dstemp = New DataSet

            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            'check current datetime
            m_strbuilderSQL = New StringBuilder
            ' DATEADD(dd, 0, DATEDIFF(dd, 0, x)) counts whole days from day zero and adds them
            ' back, which drops the time part. A trigger at 14:30 today therefore compares equal
            ' to today's midnight.
            m_strbuilderSQL.Append(" select  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime  from alert_trigger_msg_inventory")
            ' Today is formatted on the client and embedded as a string literal, which SQL Server
            ' converts for the comparison. The client clock, not getdate(), decides what today is
            ' in this check.
            m_strbuilderSQL.Append(" where  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) = '" & Format(Now.Date, g_dateconst) & "' union ")
            m_strbuilderSQL.Append(" select  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime  from alert_trigger_msg_shelf_life")
            m_strbuilderSQL.Append(" where  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) = '" & Format(Now.Date, g_dateconst) & "' union ")
            m_strbuilderSQL.Append(" select  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime  from alert_trigger_msg_reserve")
            ' UNION removes duplicate values, and every selected value is today's date, so at most
            ' one row comes back. Any row at all means today has been scanned.
            m_strbuilderSQL.Append(" where  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) = '" & Format(Now.Date, g_dateconst) & "';")


            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.Fill(m_dstemp)
            m_sqlAdapter.Dispose()

            m_dbConn.Close()
            ' The Catch also returns False, which reads the same as "not scanned yet".
            If m_dstemp.Tables(0).Rows.Count = 0 Then
                Return False
            Else
                bolResult = True
            End If

            Return bolResult
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Check Today Event has been Scanned Exception." & ex.ToString, EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Function to update email sent status into database once email has been sent
    ''' </summary>
    ''' <param name="strmsgidInv">msg_id for inventory in alert_trigger_msg</param>
    ''' <param name="strmsgidShelfLife">msg_id for shelf life in alert_trigger_msg</param>
    ''' <param name="strmsgidReserve">msg_id for reserve in alert_trigger_msg</param>
    Public Function UpdateEmailSentStatus(ByVal strmsgidInv As String, ByVal strmsgidShelfLife As String, ByVal strmsgidReserve As String) As Boolean
        ' Each argument is a comma-separated list of message ids produced by
        ' ConstructEmailMsgBody. GetNumericIdList keeps only whole numbers before they are placed
        ' in an IN list.
        UpdateEmailSentStatus = False
        ' The method exits early only when all three arguments are Nothing. Empty strings pass
        ' this check and are skipped one by one below. SendAlertMsgToMailBox passes the ToString
        ' of row values, which is never Nothing.
        If strmsgidInv Is Nothing And strmsgidShelfLife Is Nothing And strmsgidReserve Is Nothing Then
            Exit Function
        End If

        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If

            m_strbuilderSQL = New StringBuilder
            ' Each non-empty list adds one UPDATE, and all of them go to the server as a single
            ' batch in one command.
            If strmsgidInv IsNot Nothing AndAlso strmsgidInv.Trim <> String.Empty Then
                m_strbuilderSQL.Append("UPDATE alert_trigger_msg_inventory set email_sent=1 where id in (" & GetNumericIdList(strmsgidInv) & ")")
            End If
            If strmsgidShelfLife IsNot Nothing AndAlso strmsgidShelfLife.Trim <> String.Empty Then
                m_strbuilderSQL.Append("UPDATE alert_trigger_msg_shelf_life set email_sent=1 where id in (" & GetNumericIdList(strmsgidShelfLife) & ")")
            End If
            If strmsgidReserve IsNot Nothing AndAlso strmsgidReserve.Trim <> String.Empty Then
                m_strbuilderSQL.Append("UPDATE alert_trigger_msg_reserve set email_sent=1 where id in (" & GetNumericIdList(strmsgidReserve) & ")")
            End If

            m_sqlAdapter.UpdateCommand = New SqlClient.SqlCommand
            m_sqlAdapter.UpdateCommand.Connection = m_dbConn
            m_sqlAdapter.UpdateCommand.CommandText = m_strbuilderSQL.ToString
            ' ExecuteNonQuery returns the total rows changed across the batch. Example: two lists
            ' of 3 and 2 ids that all exist give i = 5.
            Dim i As Integer = m_sqlAdapter.UpdateCommand.ExecuteNonQuery

            ' A result of zero, meaning no listed id matched a row, counts as failure, and
            ' SendAlertMsgToMailBox logs it.
            If i <= 0 Then
                m_dbConn.Close()
                Return False
            End If
            m_dbConn.Close()
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Update Email Send Status Exception." & ex.ToString, EventLogEntryType.Information)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Function to keep only the numeric ids of a comma separated id list
    ''' </summary>
    Private Function GetNumericIdList(ByVal strIdList As String) As String
        ' Splits on commas, trims each piece, keeps only the pieces Long.TryParse accepts, and
        ' joins them again with commas. Example: " 12, 7,x,,30" gives "12,7,30". If no piece
        ' parses, the result has no ids.
        Dim strbuilderId As New StringBuilder
        Dim lngId As Long
        For Each strId As String In strIdList.Split(","c)
            ' TryParse also rejects values beyond the Long range, so an overflowing id is dropped
            ' instead of throwing.
            If Long.TryParse(strId.Trim, lngId) Then
                If strbuilderId.Length > 0 Then
                    strbuilderId.Append(",")
                End If
                ' Appending the parsed Long rather than the original text normalises forms such as
                ' "+007" to "7".
                strbuilderId.Append(lngId.ToString)
            End If
        Next
        Return strbuilderId.ToString
    End Function

#End Region

#Region "Function for Email Alert Messages"

    ''' <summary>
    ''' Function to obtain all alert msg inventory for company user.
    ''' </summary>
    Public Function SendAlertMsgToMailBox() As Boolean
        ' Returns True only when every built message was sent. It returns False when no
        ' configuration row exists, when there is nothing to send, or at the first failed send,
        ' which leaves later recipients' rows unsent for the next run.
        Dim ds As DataSet
        Dim bResult As Boolean = False

        ' Must run before ConstructEmailMsgBody. It sets the SMTP fields and also the subject that
        ' the body uses as its heading.
        If ReadEmailConfiguration() = False Then
            Exit Function
        End If
        ds = New DataSet
        ds = ConstructEmailMsgBody()

        ' Nothing from ConstructEmailMsgBody means the body build failed. That case and an empty
        ' result both end the method with False.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Exit Function
        Else
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                Dim dt As Data.DataTable = ds.Tables(0)
                'New email
                Dim message As New System.Net.Mail.MailMessage()
                message.Subject = m_strEmailSubject
                message.Body = dt.Rows(i)("msg_body").ToString
                ' The body is the complete HTML page that ConstructEmailMsgBody stored in this
                ' row.
                message.IsBodyHtml = True
                message.BodyEncoding = System.Text.Encoding.GetEncoding("iso-8859-1") ' the charset the body declares; sent quoted-printable, its one long line stays under SMTP's 1000-character limit
                message.From = New System.Net.Mail.MailAddress(m_strSenderEmailAddress, m_strSenderDisplayName)
                message.To.Add(New System.Net.Mail.MailAddress(dt.Rows(i)("email").ToString))
                message.Priority = MailPriority.High
                Console.WriteLine(dt.Rows(i)("email").ToString)
                Dim smtp As System.Net.Mail.SmtpClient
                Try
                    ' A new client is made for each message, with the port string converted by
                    ' CInt. A non-numeric port throws here and is logged by the general Catch.
                    smtp = New System.Net.Mail.SmtpClient(m_strSMTP, CInt(m_strPort))
                    smtp.Credentials = New NetworkCredential(m_strUserID, m_strpwd)
                    smtp.Send(message)
                    ' Rows are marked sent only after Send succeeds, so a failed send leaves them
                    ' at email_sent = 0 for the next run. A failed update after a good send is
                    ' only logged, and those rows will be emailed again next time.
                    If UpdateEmailSentStatus(dt.Rows(i)("inv_msg_id").ToString, dt.Rows(i)("shelflife_msg_id").ToString, dt.Rows(i)("reserve_msg_id").ToString) = False Then
                        EventLog.WriteEntry("EStockCardAlertService Log", "Updated Email sent status failure!", EventLogEntryType.Error)
                    End If
                Catch SmtpEx As SmtpException
                    EventLog.WriteEntry("EStockCardAlertService Log", "Send Email Exception error status code:" & _
                                    String.Format("Status code: {0}", SmtpEx.StatusCode), EventLogEntryType.Error)
                    EventLog.WriteEntry("EStockCardAlertService Log", "Send Email Exception." & SmtpEx.ToString(), EventLogEntryType.Error)
                    EventLog.WriteEntry("EStockCardAlertService Log", "Send Email Stack Trace:" & SmtpEx.StackTrace, EventLogEntryType.Error)
                    ' Returning from inside the loop stops all remaining recipients. Finally still
                    ' runs and disposes this message and client.
                    Return False
                Catch ex As Exception
                    EventLog.WriteEntry("EStockCardAlertService Log", "Send Email Exception." & ex.ToString, EventLogEntryType.Error)
                    Return False
                Finally
                    ' Runs on success and on failure, so each iteration releases its message and
                    ' client before the next one is built.
                    message.Dispose()
                    If smtp IsNot Nothing Then smtp.Dispose()
                End Try
            Next
            Return True
        End If

        Return bResult
    End Function


    ''' <summary>
    ''' Copies the SMTP host, port, sender address, display name, subject, user name and decrypted
    ''' password from the first alert_configuration row into the fields that SendAlertMsgToMailBox
    ''' uses. With no table or no row it returns False and leaves the fields unchanged.
    ''' </summary>
    Public Function ReadEmailConfiguration() As Boolean
        Dim bResult As Boolean = False

        Dim ds As New DataSet
        ds = Get_Alert_Configuration_Info()
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso _
            ds.Tables(0).Rows.Count > 0 Then
            m_strSMTP = ds.Tables(0).Rows(0)("smtp").ToString
            m_strPort = ds.Tables(0).Rows(0)("port_no").ToString
            m_strSenderEmailAddress = ds.Tables(0).Rows(0)("email_address").ToString
            m_strSenderDisplayName = ds.Tables(0).Rows(0)("email_displayname").ToString
            m_strEmailSubject = ds.Tables(0).Rows(0)("email_subject").ToString
            m_strUserID = ds.Tables(0).Rows(0)("user_name").ToString
            ' The password column holds Base64 RSA ciphertext. DecryptRSA reports no errors, so a
            ' value it cannot decrypt goes unnoticed at this point.
            m_strpwd = DecryptRSA(ds.Tables(0).Rows(0)("password").ToString)
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Fills three tables with every unsent message, each joined to its company name and to every
    ''' address subscribed to its alert and company. A message with two subscribed addresses appears
    ''' twice, once per address.
    ''' </summary>
    Public Function GetEmailAlertMsgByCompanyUser() As DataSet

        ' Created before the Try, so even a failure at Open returns a DataSet. That DataSet may
        ' have fewer than three tables, which ConstructEmailMsgBody checks.
        m_dstemp = New DataSet

        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If
            'Inventory
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_strbuilderSQL = New StringBuilder
            m_strbuilderSQL.Append(" select a.company_id, c.company_name, a.email, b.id, b.alert_id, b.event_code, b.event_desc,")
            m_strbuilderSQL.Append(" b.item_code, b.item_desc, b.uom, b.item_max_level, b.item_reorder_level, b.item_min_level, b.current_qty, b.trigger_datetime")
            m_strbuilderSQL.Append(" from alert_user_email a, alert_trigger_msg_inventory b, company_profile c")
            m_strbuilderSQL.Append(" where a.alert_id = b.alert_id And a.company_id = b.company_id And a.company_id = c.id")
            m_strbuilderSQL.Append(" and b.email_sent = 0")
            ' The ordering groups rows by company and address. Rows reach the emails in this order
            ' because ConstructEmailMsgBody walks each table from first to last.
            m_strbuilderSQL.Append(" order by a.company_id, a.email, b.event_code, b.item_code;")

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            ' Allows each query 3600 seconds instead of the 30-second ADO.NET default.
            m_sqlAdapter.SelectCommand.CommandTimeout = 3600
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            ' ConstructEmailMsgBody looks the tables up by these names, so the two places must use
            ' the same names.
            m_sqlAdapter.Fill(m_dstemp, "alert_msg_inv")
            m_sqlAdapter.Dispose()

            'ShelfLife
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_strbuilderSQL = New StringBuilder
            m_strbuilderSQL.Append(" select a.company_id, c.company_name, a.email, b.id, b.alert_id, b.event_code, b.event_desc, b.item_code, b.item_desc, b.serial_no, b.qty, b.uom,")
            m_strbuilderSQL.Append(" b.lct_code, b.expiry_date, b.balance_shelflife, b.trigger_datetime")
            m_strbuilderSQL.Append(" from alert_user_email a, alert_trigger_msg_shelf_life  b, company_profile c")
            m_strbuilderSQL.Append(" where a.alert_id = b.alert_id And a.company_id = b.company_id And a.company_id = c.id")
            m_strbuilderSQL.Append(" and b.email_sent = 0")
            m_strbuilderSQL.Append(" order by a.company_id, a.email, b.event_code, b.item_code, b.serial_no;")

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandTimeout = 3600
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.Fill(m_dstemp, "alert_msg_shelflife")
            m_sqlAdapter.Dispose()


            'Reserve
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            m_strbuilderSQL = New StringBuilder

            m_strbuilderSQL.Append(" select a.company_id, c.company_name, a.email, b.id, b.alert_id, b.event_code, b.event_desc,")
            m_strbuilderSQL.Append(" b.item_code, b.item_desc, b.serial_no, b.qty, b.uom, b.lct_code, b.reserve_date, b.duration, b.trigger_datetime")
            m_strbuilderSQL.Append(" from alert_user_email a, alert_trigger_msg_reserve  b, company_profile c")
            m_strbuilderSQL.Append(" where a.alert_id = b.alert_id And a.company_id = b.company_id And a.company_id = c.id")

            m_strbuilderSQL.Append(" and b.email_sent = 0")
            m_strbuilderSQL.Append(" order by a.company_id, a.email, b.event_code, b.item_code, b.serial_no;")

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandTimeout = 3600
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.Fill(m_dstemp, "alert_msg_reserve")
            m_sqlAdapter.Dispose()

            m_dbConn.Close()
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Get Alert Message Exception." & ex.ToString, EventLogEntryType.Error)
            Return m_dstemp
        End Try

        Return m_dstemp
    End Function

    ''' <summary>
    ''' Function to obtain distinct email address with today alert msg.
    ''' </summary>
    Public Function GetDistinctEmailAddressTable() As DataSet

        ' Produces one row per company, recipient and trigger day that has unsent messages in any
        ' of the three tables. The trigger time is cut to midnight, so a recipient with unsent
        ' rows from two different days gets two rows and two emails.
        Try
            If m_dbConn.State = ConnectionState.Closed Then
                m_dbConn.Open()
            End If
            m_sqlAdapter = New SqlClient.SqlDataAdapter
            ' Replaces m_dstemp. ConstructEmailMsgBody keeps this object through its own reference
            ' after the next query points the field at a new one.
            m_dstemp = New DataSet

            m_strbuilderSQL = New StringBuilder
            ' The empty msg_body column and the three empty id-list columns are placeholders that
            ' ConstructEmailMsgBody fills in. Without them the rows would have nowhere to hold the
            ' body and ids.
            m_strbuilderSQL.Append(" select distinct a.company_id, b.company_name, a.email, tb.trigger_datetime, '' as msg_body, '' as inv_msg_id, '' as shelflife_msg_id, '' as reserve_msg_id ")
            m_strbuilderSQL.Append(" from alert_user_email a, company_profile b,")
            m_strbuilderSQL.Append(" ( select DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime , company_id, alert_id from alert_trigger_msg_inventory where email_sent=0")
            m_strbuilderSQL.Append(" union ")
            m_strbuilderSQL.Append(" select  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime, company_id, alert_id from alert_trigger_msg_shelf_life where email_sent=0")
            m_strbuilderSQL.Append(" union ")
            m_strbuilderSQL.Append(" select  DATEADD(dd, 0, DATEDIFF(dd, 0, trigger_datetime)) as trigger_datetime, company_id, alert_id  from alert_trigger_msg_reserve where email_sent=0")
            m_strbuilderSQL.Append(" ) as tb ")
            ' The recipient must be subscribed to the same alert and company as the message for a
            ' row to appear.
            m_strbuilderSQL.Append(" where a.company_id = b.id and a.company_id = tb.company_id and a.alert_id = tb.alert_id and (")
            m_strbuilderSQL.Append(" a.alert_id in (select distinct alert_id from alert_trigger_msg_inventory)")
            m_strbuilderSQL.Append(" or a.alert_id in (select distinct alert_id from alert_trigger_msg_shelf_life)")
            m_strbuilderSQL.Append(" or a.alert_id in (select distinct alert_id from alert_trigger_msg_reserve)")
            m_strbuilderSQL.Append(") order by a.company_id")

            m_sqlAdapter.SelectCommand = New SqlClient.SqlCommand
            m_sqlAdapter.SelectCommand.Connection = m_dbConn
            m_sqlAdapter.SelectCommand.CommandText = m_strbuilderSQL.ToString
            m_sqlAdapter.Fill(m_dstemp, "alert_msg_body")
            m_sqlAdapter.Dispose()

            m_dbConn.Close()
        Catch ex As Exception
            If m_dbConn.State = ConnectionState.Open Then
                m_dbConn.Close()
            End If
            EventLog.WriteEntry("EStockCardAlertService Log", "Check Email Address Exception." & ex.ToString, EventLogEntryType.Error)
            Return m_dstemp
        End Try

        Return m_dstemp
    End Function

    ''' <summary>
    ''' Function to build message content based on email address
    ''' </summary>
    Public Function ConstructEmailMsgBody() As DataSet
        ' Builds each recipient-day row's body from the two queries. For each row it scans all
        ' three message tables and keeps messages with the same address, company and trigger day.
        ' It writes those messages as HTML tables, records their ids, and stores the page and the
        ' ids back into the row.
        Dim ds As New Data.DataSet
        Try
            ds = GetDistinctEmailAddressTable()
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                Return ds
            End If

            Dim dsAllCompanyAlertMsg As New DataSet
            ' This call points m_dstemp at a new DataSet, but ds still refers to the recipient
            ' table, so the first result is kept.
            dsAllCompanyAlertMsg = GetEmailAlertMsgByCompanyUser()
            ' Fewer than three tables means the message query failed part way. Returning Nothing
            ' makes SendAlertMsgToMailBox send nothing.
            If dsAllCompanyAlertMsg Is Nothing OrElse dsAllCompanyAlertMsg.Tables.Count < 3 Then
                Return Nothing
            End If

            Dim strbuilder_inv_id As StringBuilder
            Dim strbuilder_shelfLife_id As StringBuilder
            Dim strbuilder_reserve_id As StringBuilder
            Dim strbuilder As StringBuilder

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' New builders for each recipient row keep bodies and id lists from mixing between
                ' rows.
                strbuilder = New StringBuilder
                strbuilder_inv_id = New StringBuilder
                strbuilder_shelfLife_id = New StringBuilder
                strbuilder_reserve_id = New StringBuilder

                'Display HTML Content
                strbuilder.Append("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN""")
                strbuilder.Append("""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd"">")
                strbuilder.Append("<html xmlns=""http://www.w3.org/1999/xhtml"">")
                strbuilder.Append("<head>")
                ' This charset matches the iso-8859-1 body encoding set in SendAlertMsgToMailBox.
                ' Characters outside that set are replaced when the body is encoded.
                strbuilder.Append("<meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"" />")
                strbuilder.Append("<title>Alert Events</title>")
                ' The heading uses the subject field that ReadEmailConfiguration set, which is why
                ' that call comes first.
                strbuilder.Append("<h1>" & m_strEmailSubject & "</h1>")
                strbuilder.Append("<style type=""text/css"">")
                strbuilder.Append("table {font-size: 95%;}")
                strbuilder.Append("<!--")
                strbuilder.Append("body {")
                strbuilder.Append("font-size: 75%;")
                strbuilder.Append("line-height: 1.0;")
                strbuilder.Append("margin-left: 25px;")
                strbuilder.Append("margin-top: 25px;")
                strbuilder.Append("margin-right: 25px;")
                strbuilder.Append("margin-bottom: 25px;")
                strbuilder.Append("}")
                strbuilder.Append("-->")
                strbuilder.Append("</style></head>")
                strbuilder.Append("<body>")
                strbuilder.Append("<div align=""left"">")

                'loop all the alert msg for that company and sent in one email. 
                Dim drCompanyAlertMsgInv As DataRow
                Dim drCompanyAlertMsgShelfLife As DataRow
                Dim drCompanyAlertMsgReserve As DataRow
                ' Each flag makes its section heading and column headers appear once, just before
                ' the first matching message of that type.
                Dim bInvMsgExist As Boolean = False
                Dim bShelfLifeMsgExist As Boolean = False
                Dim bReserveMsgExist As Boolean = False
                'generate for item inventory
                Dim dtCompanyAlertMsgInv As DataTable = dsAllCompanyAlertMsg.Tables("alert_msg_inv")
                For index As Integer = 0 To dtCompanyAlertMsgInv.Rows.Count - 1
                    drCompanyAlertMsgInv = dtCompanyAlertMsgInv.Rows(index)
                    ' Both dates are formatted with g_dateconst before they are compared, so the
                    ' row's midnight value equals any message time on the same day. alert_id is
                    ' not compared, so all of one recipient's alerts for that company and day
                    ' share one email. And evaluates all three tests on every row.
                    If ds.Tables(0).Rows(i)("email").ToString() = drCompanyAlertMsgInv("email").ToString() _
                    And Format(CDate(ds.Tables(0).Rows(i)("trigger_datetime").ToString), g_dateconst) = Format(CDate(drCompanyAlertMsgInv("trigger_datetime")), g_dateconst) _
                    And ds.Tables(0).Rows(i)("company_id").ToString() = drCompanyAlertMsgInv("company_id").ToString() Then
                        'Display the HTML file relate to this alert_id and company user
                        If bInvMsgExist = False Then
                            'appear only 1 time
                            strbuilder.Append("<h2>Item Inventory</h2>")
                            strbuilder.Append("<table width=""100%"" border=""1"" cellspacing=""1"" cellpadding=""5"">")
                            strbuilder.Append("<thead>")
                            strbuilder.Append("<tr>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Event Code</div></th>")
                            strbuilder.Append("<th width=""12%"" bgcolor=""#CCCCCC""><div align=""center"">Event Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Item Code</div></th>")
                            strbuilder.Append("<th width=""20%"" bgcolor=""#CCCCCC""><div align=""center"">Item Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">UOM</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Max</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Reorder</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Min</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Current</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Trigger Datetime</div></th>")
                            strbuilder.Append("</tr>")
                            strbuilder.Append("</thead>")
                            strbuilder.Append("<tbody>")
                            bInvMsgExist = True
                        End If

                        strbuilder.Append("<tr>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgInv("event_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgInv("event_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgInv("item_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgInv("item_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgInv("uom").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgInv("item_max_level").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgInv("item_reorder_level").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgInv("item_min_level").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgInv("current_qty").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & Format(CDate(drCompanyAlertMsgInv("trigger_datetime")), g_datetimeconst) & "</div></td>")
                        strbuilder.Append("</tr>")

                        'concatent inv msg id
                        If Not strbuilder_inv_id.ToString = String.Empty Then
                            ' A comma is added only after the first id, so three matches give
                            ' "a,b,c". UpdateEmailSentStatus later marks exactly these rows as
                            ' sent.
                            strbuilder_inv_id.Append(",")
                        End If
                        strbuilder_inv_id.Append(drCompanyAlertMsgInv("id").ToString)
                    End If
                Next

                strbuilder.Append("</tbody>")
                strbuilder.Append("</table>")

                'generate for item shelf life
                Dim dtCompanyAlertMsgShelfLife As DataTable = dsAllCompanyAlertMsg.Tables("alert_msg_shelflife")
                For index As Integer = 0 To dtCompanyAlertMsgShelfLife.Rows.Count - 1
                    drCompanyAlertMsgShelfLife = dtCompanyAlertMsgShelfLife.Rows(index)
                    ' Applies the same address, day and company test as the inventory loop to the
                    ' shelf-life messages.
                    If ds.Tables(0).Rows(i)("email").ToString() = drCompanyAlertMsgShelfLife("email").ToString() _
                    And Format(CDate(ds.Tables(0).Rows(i)("trigger_datetime").ToString), g_dateconst) = Format(CDate(drCompanyAlertMsgShelfLife("trigger_datetime")), g_dateconst) _
                    And ds.Tables(0).Rows(i)("company_id").ToString() = drCompanyAlertMsgShelfLife("company_id").ToString() Then

                        'Display the HTML file relate to this alert_id and company user
                        If bShelfLifeMsgExist = False Then
                            strbuilder.Append("<h2>Item Shelf Life</h2>")
                            strbuilder.Append("<table width=""100%"" border=""1"" cellspacing=""1"" cellpadding=""5"">")
                            strbuilder.Append("<thead>")
                            strbuilder.Append("<tr>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Event Code</div></th>")
                            strbuilder.Append("<th width=""14%"" bgcolor=""#CCCCCC""><div align=""center"">Event Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Item Code</div></th>")
                            strbuilder.Append("<th width=""18%"" bgcolor=""#CCCCCC""><div align=""center"">Item Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Serial No</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Qty</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">UOM</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Location</div></th>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Expiry Date</div></th>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Remaining Shelf Life</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Trigger Datetime</div></th>")
                            strbuilder.Append("</tr>")
                            strbuilder.Append("</thead>")
                            strbuilder.Append("<tbody>")
                            bShelfLifeMsgExist = True
                        End If

                        strbuilder.Append("<tr>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("event_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("event_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("item_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("item_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("serial_no").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgShelfLife("qty").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("uom").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgShelfLife("lct_code").ToString & "</div></td>")
                        ' CDate throws on a NULL expiry date, and through the outer Catch that
                        ' discards the whole result.
                        strbuilder.Append("<td><div align=""left"">" & Format(CDate(drCompanyAlertMsgShelfLife("expiry_date")), g_dateconst) & "</div></td>")
                        ' balance_shelflife is the number of days to expiry at scan time, and it
                        ' is negative for expired stock. The column lookup ignores letter case, so
                        ' "balance_shelfLife" finds it.
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgShelfLife("balance_shelfLife").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & Format(CDate(drCompanyAlertMsgShelfLife("trigger_datetime")), g_datetimeconst) & "</div></td>")
                        strbuilder.Append("</tr>")

                        'concatent shelflife msg id
                        If Not strbuilder_shelfLife_id.ToString = String.Empty Then
                            strbuilder_shelfLife_id.Append(",")
                        End If
                        strbuilder_shelfLife_id.Append(drCompanyAlertMsgShelfLife("id").ToString)
                    End If
                Next

                strbuilder.Append("</tbody>")
                strbuilder.Append("</table>")

                'generate for item reserve
                Dim dtCompanyAlertMsgReserve As DataTable = dsAllCompanyAlertMsg.Tables("alert_msg_reserve")
                For index As Integer = 0 To dtCompanyAlertMsgReserve.Rows.Count - 1
                    drCompanyAlertMsgReserve = dtCompanyAlertMsgReserve.Rows(index)
                    ' Applies the same address, day and company test to the reservation messages.
                    If ds.Tables(0).Rows(i)("email").ToString() = drCompanyAlertMsgReserve("email").ToString() _
                    And Format(CDate(ds.Tables(0).Rows(i)("trigger_datetime").ToString), g_dateconst) = Format(CDate(drCompanyAlertMsgReserve("trigger_datetime")), g_dateconst) _
                    And ds.Tables(0).Rows(i)("company_id").ToString() = drCompanyAlertMsgReserve("company_id").ToString() Then

                        'Display the HTML file relate to this alert_id and company user
                        If bReserveMsgExist = False Then
                            strbuilder.Append("<h2>Item Locked</h2>")
                            strbuilder.Append("<table width=""100%"" border=""1"" cellspacing=""1"" cellpadding=""5"">")
                            strbuilder.Append("<thead>")
                            strbuilder.Append("<tr>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Event Code</div></th>")
                            strbuilder.Append("<th width=""14%"" bgcolor=""#CCCCCC""><div align=""center"">Event Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Item Code</div></th>")
                            strbuilder.Append("<th width=""18%"" bgcolor=""#CCCCCC""><div align=""center"">Item Description</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Serial No</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Qty</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">UOM</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Location</div></th>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Locked Date</div></th>")
                            strbuilder.Append("<th width=""8%"" bgcolor=""#CCCCCC""><div align=""center"">Duration (day)</div></th>")
                            strbuilder.Append("<th width=""10%"" bgcolor=""#CCCCCC""><div align=""center"">Trigger Datetime</div></th>")
                            strbuilder.Append("</tr>")
                            strbuilder.Append("</thead>")
                            strbuilder.Append("<tbody>")
                            bReserveMsgExist = True
                        End If

                        strbuilder.Append("<tr>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("event_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("event_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("item_code").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("item_desc").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("serial_no").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgReserve("qty").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("uom").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & drCompanyAlertMsgReserve("lct_code").ToString & "</div></td>")
                        ' reserve_date holds the reservation header's creation time; only its date
                        ' part is shown.
                        strbuilder.Append("<td><div align=""left"">" & Format(CDate(drCompanyAlertMsgReserve("reserve_date")), g_dateconst) & "</div></td>")
                        strbuilder.Append("<td><div align=""right"">" & drCompanyAlertMsgReserve("duration").ToString & "</div></td>")
                        strbuilder.Append("<td><div align=""left"">" & Format(CDate(drCompanyAlertMsgReserve("trigger_datetime")), g_datetimeconst) & "</div></td>")
                        strbuilder.Append("</tr>")

                        'concatent reserve msg id
                        If Not strbuilder_reserve_id.ToString = String.Empty Then
                            strbuilder_reserve_id.Append(",")
                        End If
                        strbuilder_reserve_id.Append(drCompanyAlertMsgReserve("id").ToString)
                    End If
                Next

                strbuilder.Append("</tbody>")
                strbuilder.Append("</table>")

                strbuilder.Append("</div>")
                strbuilder.Append("</body>")
                strbuilder.Append("</html>")

                ' SendAlertMsgToMailBox reads these four columns back for the body and for the ids
                ' it passes to UpdateEmailSentStatus.
                ds.Tables(0).Rows(i)("msg_body") = strbuilder.ToString
                ds.Tables(0).Rows(i)("inv_msg_id") = strbuilder_inv_id.ToString
                ds.Tables(0).Rows(i)("shelflife_msg_id") = strbuilder_shelfLife_id.ToString
                ds.Tables(0).Rows(i)("reserve_msg_id") = strbuilder_reserve_id.ToString
            Next

        Catch ex As Exception
            ' An error in any row discards the whole result, so no email goes to any recipient in
            ' this run. The exception text is not written to the log.
            EventLog.WriteEntry("EStockCardAlertService Log", "Construct Email Body Exception.", EventLogEntryType.Error)
            ds = Nothing
            Return ds
        End Try
        Return ds
    End Function

#End Region

End Class
