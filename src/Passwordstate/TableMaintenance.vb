' Keeps the agent's local SQLite database in step with reference data downloaded from the server,
' one table per endpoint. Each Refresh method sends a GET for the configured site with the
' APIChecksum header, turns the body into a DataTable through Crypto.ToHexBytes,
' Crypto.AES_Decrypt and Json.NET, optionally clears its table, and then inserts the rows one at a
' time. CheckTableData runs all ten refreshes only when DiscoveryScripts is empty, after creating
' the ScriptConditions, ScriptCommands and SystemSettings tables if ScriptConditions cannot be
' queried. AgentPoll_RefreshTables runs the same ten refreshes unconditionally and then tells the
' server it has finished. Both set the shared GlobalSettings.TableRefreshInProgress flag around
' the batch, and each refresh clears that flag when it fails. Errors are logged or swallowed
' rather than thrown, except inside Build8835_CreateTables, whose errors reach the caller.
Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Security.Permissions
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Imports Microsoft.Win32


Namespace Passwordstate
''' <summary>
''' Holds only Shared methods and no fields of its own. All shared state lives in GlobalSettings:
''' the agent folder that locates the database file, the server URL, the site ID, the checksum
''' header value, the refresh flag and the upgrade build number.
''' </summary>
Public Class TableMaintenance

#Region "Database Maintenance"
    ''' <summary>
    ''' Entry point that fills the local tables only when they look unpopulated. The test is a row
    ''' count of DiscoveryScripts. When the count is above zero nothing is downloaded, even if other
    ''' tables are empty. This method sends no completion notice to the server.
    ''' </summary>
    Public Shared Sub CheckTableData()

        Dim SQL As String = ""
        ' Stays 0 unless the count query returns a row. If the query throws, the catch ends the
        ' method, so the zero is never used to decide anything.
        Dim RecordCount As Integer = 0

        Try

            ' Every method in this class builds the same connection string from
            ' GlobalSettings.AgentFolder. Moving the database file means changing each of these
            ' strings.
            Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")

                SQLiteConnection.Open()

                Dim command As SQLiteCommand = New SQLiteCommand(SQLiteConnection)

                ' COUNT(*) always yields exactly one row, so the loop below runs once. If the
                ' DiscoveryScripts table does not exist, this query throws and the catch skips
                ' both the table creation and the refresh.
                SQL = "SELECT COUNT(*) AS RecordCount "
                SQL &= "FROM [DiscoveryScripts]"
                command.CommandText = SQL

                Dim reader As SQLiteDataReader = command.ExecuteReader
                Do While reader.Read()
                    RecordCount = CInt(reader.Item("RecordCount"))
                Loop
                ' The reader is closed before the Using block disposes the connection. The table
                ' probe that follows opens its own connection.
                reader.Close()

            End Using

            ' This check runs on every call, not only when the count is zero. The new tables are
            ' therefore created even in a database whose DiscoveryScripts already holds rows,
            ' provided ScriptConditions cannot be queried.
            If Not Build8835_TablesExist() Then
                ' Build8835_CreateTables has no Try of its own, so a failure there lands in the
                ' catch below and the refresh step is skipped for this call.
                Build8835_CreateTables()
            End If

            ' Only DiscoveryScripts is counted. EmptyTable is True on this path too, so tables
            ' that already hold rows (when the server sends no discovery scripts) are replaced,
            ' not added to.
            If RecordCount = 0 Then

                GlobalSettings.TableRefreshInProgress = True

                ' Each refresh catches its own exceptions, so a failing endpoint does not stop the
                ' later ones. The order of calls is the same as in AgentPoll_RefreshTables.
                RefreshHostsTable(True)
                RefreshScriptsTable(True)
                RefreshValidationScriptsTable(True)
                RefreshDiscoveryScriptsTable(True)
                RefreshAccountTypesTable(True)
                RefreshHostTypesTable(True)
                RefreshOperatingSystemsTable(True)
                RefreshDiscoveryOUsTable(True)
                RefreshScriptCommandsTable(True)
                RefreshScriptConditionsTable(True)

                GlobalSettings.TableRefreshInProgress = False
            End If

        Catch ex As Exception
            ' Covers the count query, the table probe and Build8835_CreateTables. The refresh flag
            ' is not touched here because it is only set inside the If block, whose calls handle
            ' their own errors.
            Common.LogHTTPException("CheckTableData", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forced reload of every table with EmptyTable True, so each table whose download succeeds is
    ''' replaced rather than added to. Unlike CheckTableData, it does not look at existing row
    ''' counts, and it ends by calling the server's tablerefreshcomplete endpoint.
    ''' </summary>
    Public Shared Sub AgentPoll_RefreshTables()

        Try
            ' Raised for the whole batch. A failing refresh inside the batch clears it early, as
            ' described for CheckTableData.
            GlobalSettings.TableRefreshInProgress = True

            ' None of these calls throws, because each has its own catch. Execution always reaches
            ' the notification below, even when some tables were left unchanged because their
            ' download failed.
            RefreshHostsTable(True)
            RefreshScriptsTable(True)
            RefreshValidationScriptsTable(True)
            RefreshDiscoveryScriptsTable(True)
            RefreshAccountTypesTable(True)
            RefreshHostTypesTable(True)
            RefreshOperatingSystemsTable(True)
            RefreshDiscoveryOUsTable(True)
            RefreshScriptCommandsTable(True)
            RefreshScriptConditionsTable(True)

            ' Notify the API (which will notify connected clients) that the Agent has finished refreshing the tables
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/tablerefreshcomplete/" & GlobalSettings.SiteID

            ' A new HttpClient is created for this single request and sends the same APIChecksum
            ' header as the refresh calls.
            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            ' .Result blocks this thread until the request completes. A network failure surfaces
            ' as an exception and goes to the catch below.
            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then
            Else
                Common.AddLogging("General", "API Call error for AgentPoll_RefreshTables = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for AgentPoll_RefreshTables = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
            End If

            response.Dispose()
            client.Dispose()

            GlobalSettings.TableRefreshInProgress = False

        Catch ex As Exception
            ' Clearing the flag here as well means a failed notification cannot leave it stuck at
            ' True.
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("AgentPoll_RefreshTables", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Template for all ten refresh methods. The steps are: GET the site's hosts, decode the body
    ''' into a DataTable, delete all Hosts rows if EmptyTable is True, then insert each downloaded
    ''' row. With EmptyTable False, the downloaded rows are added to whatever the table already
    ''' holds.
    ''' </summary>
    Public Shared Sub RefreshHostsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            ' The endpoint path differs per table, and every endpoint ends with the site ID. For
            ' example, site 3 requests <server URL>/remoteagent/hosts/3.
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/hosts/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            ' Only status 200 counts as success. Any other code, including other 2xx codes, takes
            ' the error branch and leaves the Hosts table untouched.
            If response.StatusCode = HttpStatusCode.OK Then

                ' The body is read as text, converted by Crypto.ToHexBytes, passed to
                ' Crypto.AES_Decrypt, and parsed by Json.NET as a DataTable. This happens before
                ' the DELETE, so a body that fails to convert, decrypt or parse throws into the
                ' catch and the existing rows survive.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                ' The delete runs on its own connection, which is disposed before any insert
                ' begins. Between this delete and the last insert, other readers of the file see a
                ' partly filled table.
                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [Hosts]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                ' An empty download skips the loop. With EmptyTable True that leaves Hosts empty,
                ' and the success message is still logged.
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        ' A new connection is opened for each row, and each INSERT commits on its
                        ' own with no surrounding transaction. If row 5 of 10 fails, rows 1 to 4
                        ' stay in the table, rows 6 to 10 are never inserted, and the catch logs
                        ' the error instead of the success line.
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [Hosts] (HostID, HostName, HostType, OperatingSystem, DatabaseServerType, SQLInstanceName, DatabasePortNumber, RemoteConnectionType, RemoteConnectionPortNumber, Tag, DiscoveryJobID) "
                            SQL &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            ' Every value passes through ToString. A JSON null arrives as DBNull
                            ' and is stored as an empty string, and a number such as 5 is stored
                            ' as the text "5" unless the column's affinity converts it. These Add
                            ' calls follow the order of the column list and the ? placeholders, so
                            ' they must stay in that order.
                            command.Parameters.AddWithValue("HostID", dr("HostID").ToString())
                            command.Parameters.AddWithValue("HostName", dr("HostName").ToString())
                            command.Parameters.AddWithValue("HostType", dr("HostType").ToString())
                            command.Parameters.AddWithValue("OperatingSystem", dr("OperatingSystem").ToString())
                            command.Parameters.AddWithValue("DatabaseServerType", dr("DatabaseServerType").ToString())
                            command.Parameters.AddWithValue("SQLInstanceName", dr("SQLInstanceName").ToString())
                            command.Parameters.AddWithValue("DatabasePortNumber", dr("DatabasePortNumber").ToString())
                            command.Parameters.AddWithValue("RemoteConnectionType", dr("RemoteConnectionType").ToString())
                            command.Parameters.AddWithValue("RemoteConnectionPortNumber", dr("RemoteConnectionPortNumber").ToString())
                            command.Parameters.AddWithValue("Tag", dr("Tag").ToString())
                            command.Parameters.AddWithValue("DiscoveryJobID", dr("DiscoveryJobID").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                ' Reached only when the response, decoding, delete and every insert all succeeded.
                Common.AddLogging("General", "Refreshed the contents of the Hosts table.")

            Else
                ' A non-200 status clears the shared flag, writes the status and reason to the
                ' local log and reports them back through the API. Neither the delete nor any
                ' insert has run, so the table keeps its previous contents.
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefresHostsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefresHostsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            ' Catches failures from the request, decoding, delete or inserts. The flag is cleared
            ' here just as in the non-200 branch. The tag passed to the logger matches the one in
            ' that branch's message, so a log search for it finds both kinds of failure.
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefresHostsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable against the scripts endpoint and the Scripts table, except
    ''' that the Inbuilt value is rewritten to "1" or "0" before it is stored.
    ''' </summary>
    Public Shared Sub RefreshScriptsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/scripts/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Decoded before the delete, so a bad payload leaves Scripts as it was.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [Scripts]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        ' One connection and one committed INSERT per script. A failure partway
                        ' keeps the scripts already inserted.
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [Scripts] (ScriptID, ScriptName, Script, Inbuilt) "
                            SQL &= "VALUES (?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            command.Parameters.AddWithValue("ScriptID", dr("ScriptID").ToString())
                            command.Parameters.AddWithValue("ScriptName", dr("ScriptName").ToString())
                            command.Parameters.AddWithValue("Script", dr("Script").ToString())
                            ' Json.NET reads a JSON boolean into a Boolean column, whose ToString
                            ' gives "True" or "False". So true is stored as "1". Any other value,
                            ' including a null that ToString turns into an empty string, is stored
                            ' as "0".
                            If dr("Inbuilt").ToString() = "True" Then
                                command.Parameters.AddWithValue("Inbuilt", "1")
                            Else
                                command.Parameters.AddWithValue("Inbuilt", "0")
                            End If
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the Scripts table.")

            Else
                ' The old Scripts rows stay in place on a non-200 status, because the delete has
                ' not run yet.
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            ' Any thrown error also clears the shared flag, so later calls in the same batch see
            ' it as False.
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshScriptsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors RefreshScriptsTable, including the Inbuilt mapping, but uses the validationscripts
    ''' endpoint and the ValidationScripts table.
    ''' </summary>
    Public Shared Sub RefreshValidationScriptsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/validationscripts/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Decoding comes before the delete, so a body that cannot be decrypted or parsed
                ' leaves the previous validation scripts in place.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [ValidationScripts]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [ValidationScripts] (ScriptID, ScriptName, Script, Inbuilt) "
                            SQL &= "VALUES (?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            command.Parameters.AddWithValue("ScriptID", dr("ScriptID").ToString())
                            command.Parameters.AddWithValue("ScriptName", dr("ScriptName").ToString())
                            command.Parameters.AddWithValue("Script", dr("Script").ToString())
                            ' Same rule as in RefreshScriptsTable: only a value whose text is
                            ' "True" becomes "1", and everything else, including nulls, becomes
                            ' "0".
                            If dr("Inbuilt").ToString() = "True" Then
                                command.Parameters.AddWithValue("Inbuilt", "1")
                            Else
                                command.Parameters.AddWithValue("Inbuilt", "0")
                            End If
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the ValidationScripts table.")

            Else
                ' A non-200 status changes nothing in ValidationScripts. It only clears the flag
                ' and logs and reports the status.
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshValidationScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshValidationScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshValidationScriptsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads DiscoveryScripts, the one table CheckTableData counts. If a download with zero
    ''' rows arrives while EmptyTable is True, this table is left empty. The next CheckTableData
    ''' then refills every table, clearing each one first.
    ''' </summary>
    Public Shared Sub RefreshDiscoveryScriptsTable(EmptyTable As Boolean)

        ' Same download, decode, delete and insert steps as the other refreshes, applied to
        ' DiscoveryScripts.
        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/discoveryscripts/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Parsed before any change to the table, so a failed decode leaves the existing
                ' discovery scripts, and therefore CheckTableData's row count, as they were.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [DiscoveryScripts]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            ' Only three columns are stored here. Unlike Scripts and
                            ' ValidationScripts, no Inbuilt value is read from the downloaded row,
                            ' so a payload without that column still inserts cleanly.
                            SQL = "INSERT INTO [DiscoveryScripts] (ScriptID, ScriptName, Script) "
                            SQL &= "VALUES (?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            command.Parameters.AddWithValue("ScriptID", dr("ScriptID").ToString())
                            command.Parameters.AddWithValue("ScriptName", dr("ScriptName").ToString())
                            command.Parameters.AddWithValue("Script", dr("Script").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the DiscoveryScripts table.")

            Else
                ' A non-200 status keeps the current rows. This matters because an unchanged
                ' non-empty DiscoveryScripts stops CheckTableData from reloading everything.
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshDiscoveryScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshDiscoveryScriptsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshDiscoveryScriptsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for the two-column AccountTypes table.
    ''' </summary>
    Public Shared Sub RefreshAccountTypesTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/accounttypes/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' A payload that fails to decode throws before the delete, so account types
                ' already stored are kept.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [AccountTypes]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [AccountTypes] (AccountTypeID, AccountType) "
                            SQL &= "VALUES (?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            ' Both values are stored through ToString. A missing AccountTypeID
                            ' column in the download throws here, and the catch stops the loop
                            ' with earlier rows already committed.
                            command.Parameters.AddWithValue("AccountTypeID", dr("AccountTypeID").ToString())
                            command.Parameters.AddWithValue("AccountType", dr("AccountType").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the AccountTypes table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshAccountTypesTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshAccountTypesTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshAccountTypesTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for the two-column HostTypes table.
    ''' </summary>
    Public Shared Sub RefreshHostTypesTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/hosttypes/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Decoded before the delete, as in the other refreshes.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [HostTypes]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [HostTypes] (HostTypeID, HostType) "
                            SQL &= "VALUES (?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            ' Each row's ID and name are copied as text. A null in either becomes
                            ' an empty string.
                            command.Parameters.AddWithValue("HostTypeID", dr("HostTypeID").ToString())
                            command.Parameters.AddWithValue("HostType", dr("HostType").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the HostTypes table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshHostTypesTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshHostTypesTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshHostTypesTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for OperatingSystems. Each row also carries a HostTypeID and
    ''' an ADAttribute.
    ''' </summary>
    Public Shared Sub RefreshOperatingSystemsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/operatingsystems/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' A decode failure leaves the stored operating systems untouched, because the
                ' delete below has not run yet.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [OperatingSystems]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [OperatingSystems] (OperatingSystemID, OperatingSystem, HostTypeID, ADAttribute) "
                            SQL &= "VALUES (?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            command.Parameters.AddWithValue("OperatingSystemID", dr("OperatingSystemID").ToString())
                            command.Parameters.AddWithValue("OperatingSystem", dr("OperatingSystem").ToString())
                            ' HostTypeID is copied from the downloaded row as given. Nothing here
                            ' checks it against the HostTypes rows written by
                            ' RefreshHostTypesTable.
                            command.Parameters.AddWithValue("HostTypeID", dr("HostTypeID").ToString())
                            command.Parameters.AddWithValue("ADAttribute", dr("ADAttribute").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the OperatingSystems table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshOperatingSystemsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshOperatingSystemsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshOperatingSystemsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for the DiscoveryOUs table, which links each OU to a
    ''' DiscoveryJobID.
    ''' </summary>
    Public Shared Sub RefreshDiscoveryOUsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/discoveryous/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Parsed before the delete, so a bad body leaves the existing OU rows.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [DiscoveryOUs]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [DiscoveryOUs] (OUID, ADOU, DiscoveryJobID, RecurseChildOUs) "
                            SQL &= "VALUES (?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            command.Parameters.AddWithValue("OUID", dr("OUID").ToString())
                            command.Parameters.AddWithValue("ADOU", dr("ADOU").ToString())
                            command.Parameters.AddWithValue("DiscoveryJobID", dr("DiscoveryJobID").ToString())
                            ' RecurseChildOUs is stored with plain ToString. A JSON boolean
                            ' therefore becomes "True" or "False", not the "1" or "0" produced for
                            ' Inbuilt in the script tables.
                            command.Parameters.AddWithValue("RecurseChildOUs", dr("RecurseChildOUs").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the DiscoveryOUs table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshDiscoveryOUsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshDiscoveryOUsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshDiscoveryOUsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for ScriptCommands. Build8835_CreateTables gives that table
    ''' ScriptCommandID as primary key plus a unique index, so a repeated ID fails its INSERT. The
    ''' repeat can come from the download itself or from rows left behind when EmptyTable is False.
    ''' </summary>
    Public Shared Sub RefreshScriptCommandsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/scriptcommands/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Decoded before the delete, as in the other refreshes.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [ScriptCommands]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [ScriptCommands] (ScriptCommandID, Command, WaitForOutput, Comment, ScriptID, OrderIndex) "
                            SQL &= "VALUES (?, ?, ?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            ' ScriptCommandID and ScriptID are bound as text, but their columns
                            ' are declared INT. SQLite's integer affinity stores text such as "42"
                            ' as the integer 42. WaitForOutput, Comment and OrderIndex are TEXT
                            ' columns and keep the text as given.
                            command.Parameters.AddWithValue("ScriptCommandID", dr("ScriptCommandID").ToString())
                            command.Parameters.AddWithValue("Command", dr("Command").ToString())
                            command.Parameters.AddWithValue("WaitForOutput", dr("WaitForOutput").ToString())
                            command.Parameters.AddWithValue("Comment", dr("Comment").ToString())
                            command.Parameters.AddWithValue("ScriptID", dr("ScriptID").ToString())
                            command.Parameters.AddWithValue("OrderIndex", dr("OrderIndex").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the ScriptCommands table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshScriptCommandsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshScriptCommandsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshScriptCommandsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as RefreshHostsTable for ScriptConditions. This is the table
    ''' Build8835_TablesExist queries to decide whether the newer tables exist.
    ''' </summary>
    Public Shared Sub RefreshScriptConditionsTable(EmptyTable As Boolean)

        Dim SQL As String = ""

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/scriptconditions/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                ' Decoded before the delete, so a failed decode keeps the existing conditions.
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                If EmptyTable Then
                    Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQL = "DELETE FROM [ScriptConditions]"
                        Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                        SQLiteConnection.Open()
                        SQLCommand.ExecuteNonQuery()
                        SQLCommand.Dispose()
                    End Using
                End If

                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                            SQL = "INSERT INTO [ScriptConditions] (ScriptConditionID, ResultsMatch, ResultsType, ScriptID) "
                            SQL &= "VALUES (?, ?, ?, ?)"
                            Dim command As New SQLiteCommand(SQLiteConnection)
                            command.CommandText = SQL
                            ' ScriptConditionID is the primary key with a unique index, so a
                            ' duplicate ID in one download inserts the first copy and then throws
                            ' on the second. The catch then skips the remaining rows.
                            command.Parameters.AddWithValue("ScriptConditionID", dr("ScriptConditionID").ToString())
                            command.Parameters.AddWithValue("ResultsMatch", dr("ResultsMatch").ToString())
                            command.Parameters.AddWithValue("ResultsType", dr("ResultsType").ToString())
                            command.Parameters.AddWithValue("ScriptID", dr("ScriptID").ToString())
                            SQLiteConnection.Open()
                            command.ExecuteNonQuery()
                            SQLiteConnection.Close()
                        End Using
                    Next
                End If

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Refreshed the contents of the ScriptConditions table.")

            Else
                GlobalSettings.TableRefreshInProgress = False
                Common.AddLogging("General", "API Call error for RefreshScriptConditionsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for RefreshScriptConditionsTable = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If

        Catch ex As Exception
            GlobalSettings.TableRefreshInProgress = False
            Common.LogHTTPException("RefreshScriptConditionsTable", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs SQLite's VACUUM, which rebuilds the database file and releases the pages freed by
    ''' DELETE statements such as the refresh deletes. VACUUM cannot run while another connection is
    ''' writing to the file. In that case, or on any other error, the exception is logged and not
    ''' thrown.
    ''' </summary>
    Public Shared Sub ShrinkDatabase()

        Dim SQL As String = ""

        Try
            Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                SQL = "VACUUM"
                Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                SQLiteConnection.Open()
                SQLCommand.ExecuteNonQuery()
                SQLCommand.Dispose()
            End Using
        Catch ex As Exception
            Common.LogHTTPException("ShrinkDatabase", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only if a query against ScriptConditions can be executed. That table serves as
    ''' the marker for all three tables made by Build8835_CreateTables.
    ''' </summary>
    Public Shared Function Build8835_TablesExist() As Boolean

        Dim TablesExist As Boolean = False
        Dim SQL As String = ""

        Try
            Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                SQLiteConnection.Open()
                ' ExecuteReader succeeds on an empty table, so this tests whether the table
                ' exists, not whether it has content. No row is ever read.
                SQL = "SELECT * "
                SQL &= "FROM [ScriptConditions] "
                Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
                Dim reader As SQLiteDataReader = SQLCommand.ExecuteReader
                ' Only reached when the query ran without throwing.
                TablesExist = True
                reader.Close()
                SQLCommand.Dispose()
            End Using
        Catch ex As Exception

        End Try

        ' Assigning to the function's own name sets the value it returns.
        Build8835_TablesExist = TablesExist

    End Function

    ''' <summary>
    ''' Drops and recreates ScriptConditions, ScriptCommands and SystemSettings, so any rows they
    ''' held are lost. It then seeds SystemSettings with a single build-number row of "0" and copies
    ''' that value into GlobalSettings. There is no Try here, so failures propagate to the caller.
    ''' </summary>
    Public Shared Sub Build8835_CreateTables()

        Dim SQL As String = ""

        Common.AddLogging("General", "Started adding new tables as part of Build 8835 upgrade.")

        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            ' Each table is built on its own connection in a single multi-statement batch.
            ' System.Data.SQLite runs the statements of one CommandText in order.
            SQLiteConnection.Open()

            SQL = "PRAGMA foreign_keys = false;
                            -- -------------------------------------
                            -- Table structure for ScriptConditions
                            -- -------------------------------------
                            DROP TABLE IF EXISTS ""ScriptConditions"";
                            CREATE TABLE ""ScriptConditions"" (
                              ""ScriptConditionID"" INT,
                              ""ResultsMatch"" TEXT,
                              ""ResultsType"" TEXT,
                              ""ScriptID"" INT,
                              PRIMARY KEY (""ScriptConditionID"")
                            );

                            -- --------------------------------------------
                            -- Indexes structure for table ScriptConditions
                            -- --------------------------------------------
                            CREATE UNIQUE INDEX ""ScriptConditions_ScriptConditionID_uindex""
                            ON ""ScriptConditions"" (
                              ""ScriptConditionID"" ASC
                            );

                            PRAGMA foreign_keys = true;"

            Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
            ' The batch has no explicit transaction, so statements that succeeded before a failing
            ' one stay applied. The exception then skips the later tables and the SystemSettings
            ' seed.
            SQLCommand.ExecuteNonQuery()

        End Using

        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            SQLiteConnection.Open()

            ' Same layout as ScriptConditions. The schema here defines the columns
            ' RefreshScriptCommandsTable inserts into, so the two must change together.
            SQL = "PRAGMA foreign_keys = false;
                            -- ----------------------------------
                            -- Table structure for ScriptCommands
                            -- ----------------------------------
                            DROP TABLE IF EXISTS ""ScriptCommands"";
                            CREATE TABLE ""ScriptCommands"" (
                              ""ScriptCommandID"" INT,
                              ""Command"" TEXT,
                              ""WaitForOutput"" TEXT,
                              ""Comment"" TEXT,
                              ""ScriptID"" INT,
                              ""OrderIndex"" TEXT,
                              PRIMARY KEY (""ScriptCommandID"")
                            );

                            -- ------------------------------------------
                            -- Indexes structure for table ScriptCommands
                            -- ------------------------------------------
                            CREATE UNIQUE INDEX ""ScriptCommands_ScriptCommandID_uindex""
                            ON ""ScriptCommands"" (
                              ""ScriptCommandID"" ASC
                            );

                            PRAGMA foreign_keys = true;
                            "

            Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
            ' Runs the drop, create and index statements for ScriptCommands. Any failure ends the
            ' method before SystemSettings is touched.
            SQLCommand.ExecuteNonQuery()

        End Using


        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            SQLiteConnection.Open()

            ' SystemSettings has a single column and no key, so nothing in the schema limits it to
            ' one row. Because it is dropped first, this method always leaves exactly the one row
            ' inserted below.
            SQL = "PRAGMA foreign_keys = false;
                            -- ----------------------------------
                            -- Table structure for SystemSettings
                            -- ----------------------------------
                            DROP TABLE IF EXISTS ""SystemSettings"";
                            CREATE TABLE ""SystemSettings"" (
                              ""AgentUpgradeBuildNo"" TEXT
                            );

                            PRAGMA foreign_keys = true;
                            "

            Dim SQLCommand As New SQLiteCommand(SQL, SQLiteConnection)
            SQLCommand.ExecuteNonQuery()

        End Using

        Using SQLiteConnection As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            ' Seeds the only settings row with "0". The value is bound through a ? placeholder
            ' like the refresh inserts.
            SQL = "INSERT INTO [SystemSettings] (AgentUpgradeBuildNo) "
            SQL &= "VALUES (?)"
            Dim SQLCommand As New SQLiteCommand(SQLiteConnection)
            SQLCommand.CommandText = SQL
            SQLCommand.Parameters.AddWithValue("AgentUpgradeBuildNo", "0")
            SQLiteConnection.Open()
            SQLCommand.ExecuteNonQuery()
            SQLiteConnection.Close()
        End Using

        ' Keeps the in-memory setting equal to the row just written, so later reads of
        ' GlobalSettings match the table without querying it.
        GlobalSettings.AgentUpgradeBuildNo = "0"

        Common.AddLogging("General", "Finished adding new tables as part of Build 8835 upgrade.")
    End Sub

#End Region
End Class
End Namespace
