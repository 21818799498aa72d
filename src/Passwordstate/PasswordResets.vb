' Fetches this site's queued password-reset tasks from the Passwordstate API, carries them out,
' and reports the outcome back. QueryPasswordResets downloads and decrypts the task table and
' fills each task's script from the local SQLite Scripts table. It does the same for dependencies
' fetched by QueryDependencies, then hands both tables to ProcessPendingResetTasksStage2. That
' method resets Active Directory accounts directly through SynchronizeAccount, or runs a
' PowerShell script built by UpdateScriptVariables, then runs the dependencies of each successful
' reset. Results are encrypted and posted back, or saved to the local ResetResults table when the
' API is not alive; GlobalSettings.PasswordResetInProgress stays set while this runs and is
' cleared on the success, error and exception paths.
Option Explicit On

Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports System.DirectoryServices

Namespace Passwordstate
''' <summary>
''' Holds only Shared members and keeps no fields of its own. State shared with the rest of the
''' agent lives in GlobalSettings and ResetsTracking.
''' </summary>
Public Class PasswordResets

    ''' <summary>
    ''' Runs one full reset cycle: fetch, enrich with scripts and dependencies, execute, then report
    ''' or store. Any exception, including one raised in QueryDependencies or
    ''' ProcessPendingResetTasksStage2, ends up in the Catch at the bottom, which clears both
    ''' progress flags.
    ''' </summary>
    Public Shared Sub QueryPasswordResets()

        Dim SQL As String = ""

        Dim ResetsCount As Integer = 0
        ' This schema documents the expected task columns, but the decrypt step replaces the
        ' instance with a table deserialized from the API's JSON. The columns that later code
        ' reads or writes (ScriptName, Script, ADAccount, Dependencies and others) must therefore
        ' arrive in that JSON.
        Dim ResetTasksDataTable As New DataTable
        ' Local copy of every row in the SQLite Scripts table, used to look up a script's name and
        ' body by ScriptID for both tasks and dependencies.
        Dim ScriptsDataTable As New DataTable
        ' Replaced by the table that QueryDependencies returns; the columns declared here match
        ' the empty table it builds.
        Dim DependenciesDataTable As New DataTable
        ' Assigned only from ProcessPendingResetTasksStage2, which builds it with one row per
        ' reset attempt.
        Dim ResetResultsDataTable As DataTable


        ' Setup ResetTasksDataTable - ResetTasks and HostIDs, for each PasswordID  and ScriptID..
        ResetTasksDataTable.Columns.Add("ResetTaskQueueID").DataType = GetType(System.Int32)
        ResetTasksDataTable.Columns.Add("QueuedAt").DataType = GetType(System.DateTime)
        ResetTasksDataTable.Columns.Add("PasswordID").DataType = GetType(System.Int32)
        ResetTasksDataTable.Columns.Add("Title")
        ResetTasksDataTable.Columns.Add("UserName")
        ResetTasksDataTable.Columns.Add("Description")
        ResetTasksDataTable.Columns.Add("ExpiryDate").DataType = GetType(System.DateTime)
        ResetTasksDataTable.Columns.Add("URL")
        ResetTasksDataTable.Columns.Add("Password")
        ResetTasksDataTable.Columns.Add("OldPassword")
        ResetTasksDataTable.Columns.Add("GenericField1")
        ResetTasksDataTable.Columns.Add("GenericField2")
        ResetTasksDataTable.Columns.Add("GenericField3")
        ResetTasksDataTable.Columns.Add("GenericField4")
        ResetTasksDataTable.Columns.Add("GenericField5")
        ResetTasksDataTable.Columns.Add("GenericField6")
        ResetTasksDataTable.Columns.Add("GenericField7")
        ResetTasksDataTable.Columns.Add("GenericField8")
        ResetTasksDataTable.Columns.Add("GenericField9")
        ResetTasksDataTable.Columns.Add("GenericField10")
        ResetTasksDataTable.Columns.Add("AccountTypeID")
        ResetTasksDataTable.Columns.Add("AccountType")
        ResetTasksDataTable.Columns.Add("Notes")
        ResetTasksDataTable.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        ResetTasksDataTable.Columns.Add("PasswordList")
        ResetTasksDataTable.Columns.Add("TreePath")
        ResetTasksDataTable.Columns.Add("ADAccount").DataType = GetType(System.Boolean)
        ResetTasksDataTable.Columns.Add("ADDomainNetBIOS")
        ResetTasksDataTable.Columns.Add("FQDN")
        ResetTasksDataTable.Columns.Add("ADDomainLDAP")
        ResetTasksDataTable.Columns.Add("ScheduledReset").DataType = GetType(System.Boolean)
        ResetTasksDataTable.Columns.Add("ScriptID")
        ResetTasksDataTable.Columns.Add("PrivilegedAccountUserName")
        ResetTasksDataTable.Columns.Add("PrivilegedAccountPassword")
        ResetTasksDataTable.Columns.Add("EnablePassword")
        ResetTasksDataTable.Columns.Add("KeyType")
        ResetTasksDataTable.Columns.Add("PassPhrase")
        ResetTasksDataTable.Columns.Add("PrivateKey")
        ResetTasksDataTable.Columns.Add("HostID")
        ResetTasksDataTable.Columns.Add("HostName")
        ResetTasksDataTable.Columns.Add("HostType")
        ResetTasksDataTable.Columns.Add("OperatingSystem")
        ResetTasksDataTable.Columns.Add("SQLInstanceName")
        ResetTasksDataTable.Columns.Add("DatabasePortNumber")
        ResetTasksDataTable.Columns.Add("RemoteConnectionPortNumber")
        ResetTasksDataTable.Columns.Add("DelayPasswordResetTasks")
        ResetTasksDataTable.Columns.Add("Dependencies")
        ResetTasksDataTable.Columns.Add("ScriptName")
        ResetTasksDataTable.Columns.Add("Script")
        ResetTasksDataTable.Columns.Add("LDAP").DataType = GetType(System.Boolean)
        ResetTasksDataTable.Columns.Add("Inbuilt")
        ResetTasksDataTable.Columns.Add("Template")

        ' Setup Scripts DataTable - so that later we can update the PasswordResetTasksDataTable with scripts for each PasswordID where the ScriptName is required as well 
        ScriptsDataTable.Columns.Add("ScriptID").DataType = GetType(System.Int32)
        ScriptsDataTable.Columns.Add("ScriptName")
        ScriptsDataTable.Columns.Add("Script")

        ' Setup Dependencies DataTable - so that later we can update the dependencies with scripts for each PasswordID where the ScriptName is required as well 
        DependenciesDataTable.Columns.Add("TaskID").DataType = GetType(System.Int32)
        DependenciesDataTable.Columns.Add("DependencyType")
        DependenciesDataTable.Columns.Add("DependencyName")
        DependenciesDataTable.Columns.Add("HostID")
        DependenciesDataTable.Columns.Add("PasswordID")
        DependenciesDataTable.Columns.Add("ScriptID")
        DependenciesDataTable.Columns.Add("ScriptName")
        DependenciesDataTable.Columns.Add("Script")
        DependenciesDataTable.Columns.Add("HostName")
        DependenciesDataTable.Columns.Add("SQLInstanceName")
        DependenciesDataTable.Columns.Add("DatabasePortNumber")
        DependenciesDataTable.Columns.Add("RemoteConnectionPortNumber")
        DependenciesDataTable.Columns.Add("OperatingSystem")
        DependenciesDataTable.Columns.Add("Inbuilt")
        DependenciesDataTable.Columns.Add("Template")

        ' StartTime holds Environment.TickCount milliseconds; the gap to EndTime becomes the
        ' hh:mm:ss ElapsedTime string sent with the results.
        Dim StartTime As Integer = 0
        Dim EndTime As Integer
        Dim ElapsedTime As String
        Dim TimeSpan As TimeSpan

        StartTime = System.Environment.TickCount
        Try
            ' Raised before any network call so other agent code can see that a reset batch is
            ' running.
            GlobalSettings.PasswordResetInProgress = True
            Dim AgentFolder As String = GlobalSettings.AgentFolder

            Common.AddLogging("PasswordResets", "Starting querying for scheduled Password Resets.")

            ' Make API call to Passwordstate to return records
            Dim APIURL As String = GlobalSettings.PasswordstateURL + "/remoteagentresets/passwordresets/" + GlobalSettings.SiteID

            ' Reused later for the result postback, so it is disposed only after that post
            ' completes.
            Dim client As New HttpClient()
            ' Every call to the remote-agent endpoints carries the APIChecksum header;
            ' QueryDependencies and the postback add it in the same way.
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            ' .Result blocks this thread until the GET completes, so the whole cycle runs
            ' synchronously.
            Dim response As HttpResponseMessage = client.GetAsync(APIURL).Result

            ' Only HTTP 200 is treated as success. Any other status goes to the Else branch, which
            ' logs and reports the status code and reason phrase.
            If response.StatusCode = System.Net.HttpStatusCode.OK Then

                ' Convert string datas data into DataTable
                ResetTasksDataTable = JsonConvert.DeserializeObject(Of System.Data.DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                ' Number of accounts in this batch, used only in the log messages.
                ResetsCount = ResetTasksDataTable.Rows.Count

                ' An empty batch skips all processing and falls through to disposal and the
                ' "Finished querying" log line.
                If ResetTasksDataTable.Rows.Count > 0 Then

                    Common.AddLogging("PasswordResets", "Started processing Password Resets for " + ResetsCount.ToString + " different accounts.")

                    ' Read in the Scripts associated with each record in the return.
                    Using SQLiteConnection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
                        ' The database path is AgentFolder\App_Data\PasswordstateAgent.db, the
                        ' same file that later writes to ResetResults and ScriptCommands use.
                        SQLiteConnection.Open()

                        SQL = "SELECT * "
                        SQL += "FROM [Scripts] "
                        Dim SQLiteCommand As SQLiteCommand = New SQLiteCommand(SQL, SQLiteConnection)

                        Dim SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()

                        If SQLiteDataReader.HasRows Then
                            While SQLiteDataReader.Read()

                                ' ScriptID goes into an Int32 column. The matching loops below
                                ' compare it through ToString, so a stored 7 matches a task
                                ' ScriptID of "7".
                                ScriptsDataTable.Rows.Add(SQLiteDataReader("ScriptID").ToString, SQLiteDataReader("ScriptName").ToString, SQLiteDataReader("Script"))

                            End While

                        End If
                        ' Reader and command are disposed before the Using block closes the
                        ' connection.
                        SQLiteDataReader.Dispose()
                        SQLiteCommand.Dispose()

                    End Using

                    ' With no local scripts, no task is executed and no results are posted. The
                    ' error asks for a table refresh, and control falls through to the normal
                    ' disposal below.
                    If ScriptsDataTable.Rows.Count = 0 Then

                        GlobalSettings.PasswordResetInProgress = False
                        Common.AddLogging("PasswordResets", "API Call error for QueryPasswordResets - No Password Reset Scripts found. Please Refresh all Remote Tables for the Site Location with SiteID = '" + GlobalSettings.SiteID + "'.")
                        Common.ReportErrorBackToAPI("API Call error for QueryPasswordResets - No Password Reset Scripts found. Please Refresh all Remote Tables for the Site Location with SiteID = '" + GlobalSettings.SiteID + "'.")

                    Else

                        ' Loop through the datatable and update the scripts into the TasksDataTable
                        For i As Integer = 0 To ResetTasksDataTable.Rows.Count - 1 Step 1

                            ' ScriptName and Script start empty, so an unmatched ScriptID writes
                            ' empty strings into the task row.
                            Dim ScriptName As String = ""
                            Dim Script As String = ""
                            ' ScriptID is compared as text; the value "0" means the task carries
                            ' no script, and its ScriptName and Script columns are left as the API
                            ' sent them.
                            Dim TaskScriptID As String = ResetTasksDataTable.Rows(i).Item("ScriptID").ToString

                            If TaskScriptID <> "0" Then

                                ' Scans every cached script rather than stopping at the first hit,
                                ' so if two rows share an ID the last one wins. An empty Script
                                ' later triggers the table refresh in UpdateScriptVariables.
                                For Each Row As DataRow In ScriptsDataTable.Rows

                                    If Row("ScriptID").ToString = TaskScriptID Then

                                        ScriptName = Row("ScriptName").ToString
                                        Script = Row("Script").ToString

                                    End If

                                Next

                                ' Writes back into the deserialized row, so this only works if the
                                ' API's JSON included ScriptName and Script columns.
                                ResetTasksDataTable.Rows(i).Item("ScriptName") = ScriptName
                                ResetTasksDataTable.Rows(i).Item("Script") = Script

                            End If

                        Next

                        ' Returns an empty table with the expected columns when the dependencies
                        ' call does not return 200, so the loop below simply does nothing.
                        DependenciesDataTable = QueryDependencies()

                        If DependenciesDataTable.Rows.Count > 0 Then

                            For i As Integer = 0 To DependenciesDataTable.Rows.Count - 1 Step 1

                                Dim DependencyScriptName As String = ""
                                Dim DependencyScript As String = ""
                                ' Dependencies use the same "0" means no script rule and the same
                                ' last-match lookup as the tasks above.
                                Dim DependencyScriptID As String = DependenciesDataTable.Rows(i).Item("ScriptID").ToString

                                If DependencyScriptID <> "0" Then

                                    For Each Row As DataRow In ScriptsDataTable.Rows

                                        If Row("ScriptID").ToString = DependencyScriptID Then

                                            DependencyScriptName = Row("ScriptName").ToString
                                            DependencyScript = Row("Script").ToString

                                        End If

                                    Next

                                    ' The dependency row now carries the script body that
                                    ' ProcessPendingResetTasksStage2 passes to
                                    ' UpdateScriptVariables.
                                    DependenciesDataTable.Rows(i).Item("ScriptName") = DependencyScriptName
                                    DependenciesDataTable.Rows(i).Item("Script") = DependencyScript

                                End If

                            Next

                        End If

                        ' Now we need to process the ResetTasksDataTable and start resetting the passwords
                        ResetResultsDataTable = ProcessPendingResetTasksStage2(ResetTasksDataTable, DependenciesDataTable)

                        ' Logged before the postback, so a failure after this point still leaves a
                        ' record that every task was processed.
                        Common.AddLogging("PasswordResets", "Finished processing Password Resets for " + ResetsCount.ToString + " different accounts. Results will now be sent back to the API.")

                        ' Let's make sure the user signs out of their session before reporting reset success/failure back to the API
                        Thread.Sleep(1000)

                        ' Determine the elapsed time before we send report back to the API
                        ElapsedTime = ""
                        ' Worked example: StartTime 1,000,000 and EndTime 1,125,500 give 125.5
                        ' seconds, shown as "00:02:05" after zero-padding each part to two digits.
                        EndTime = System.Environment.TickCount
                        TimeSpan = System.TimeSpan.FromSeconds((EndTime - StartTime) / 1000)
                        ElapsedTime = TimeSpan.Hours.ToString.PadLeft(2, "0"c) + ":" + TimeSpan.Minutes.ToString.PadLeft(2, "0"c) + ":" + TimeSpan.Seconds.ToString.PadLeft(2, "0"c)

                        ' After resetting each password related to the task, let's update the Queue table in Passwordstate
                        If PasswordstateAgent.APIAlive() = True Then

                            ' The payload is the results table serialized to JSON, AES-encrypted,
                            ' then hex-encoded, mirroring the hex-decode-then-decrypt step used on
                            ' incoming data.
                            Common.AddLogging("PasswordResets", "API Alive and about to send back results.")

                            ' Prepare encrypted Data for sending back in the API call
                            Dim EncryptedResetResults As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(ResetResultsDataTable)))

                            ' AgentPostResults wraps the encrypted results with the elapsed time
                            ' so the server receives both in one JSON body.
                            Dim AgentPostResults As New AgentPostResults
                            AgentPostResults.EncryptedData = EncryptedResetResults
                            AgentPostResults.ElapsedTime = ElapsedTime

                            ' The envelope is sent as UTF-8 application/json.
                            Dim PostData As StringContent = New StringContent(JsonConvert.SerializeObject(AgentPostResults), System.Text.Encoding.UTF8, "application/json")

                            ' Make API call to Passwordstate to post results
                            Dim client_PostBackResults As New HttpClient
                            ' BaseAddress and the checksum header are set on this second client.
                            client_PostBackResults.BaseAddress = New Uri(GlobalSettings.PasswordstateURL)
                            client_PostBackResults.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                            ' The results go to the same
                            ' /remoteagentresets/passwordresets/{SiteID} URL that the tasks were
                            ' read from, as a POST instead of a GET.
                            Dim response_PostingResults As HttpResponseMessage = client.PostAsync(APIURL, PostData).Result
                            ' A failed postback is logged and reported only; nothing is written to
                            ' the local ResetResults table on this path.
                            If Not response_PostingResults.StatusCode = System.Net.HttpStatusCode.OK Then
                                Common.AddLogging("PasswordResets", "QueryPasswordResets - Failed Postback = " + response_PostingResults.ReasonPhrase.ToString)
                                Common.ReportErrorBackToAPI("QueryPasswordResets - Failed Postback = " + response_PostingResults.ReasonPhrase.ToString)
                            End If

                            ' Cleared here, and again at the end of the OK branch; setting it
                            ' twice is harmless.
                            GlobalSettings.PasswordResetInProgress = False

                            response_PostingResults.Dispose()
                            client_PostBackResults.Dispose()

                        Else ' the API is currently not running, so we need to write the results into the database so the next time the Agent starts, it will start processing these results.

                            ' ResetsTracking keeps the pending flag as the string "True" or
                            ' "False", not a Boolean, along with the elapsed time for the stored
                            ' results.
                            ResetsTracking.ResetsInProgress = "True"
                            ResetsTracking.ElapsedTime = ElapsedTime

                            ' Empties ResetResults first, so the table holds only this batch's
                            ' results and never a mix of runs.
                            Using SQLiteConnection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                                SQL = "DELETE FROM [ResetResults]"

                                Dim DeleteSQLiteCommand As SQLiteCommand = New SQLiteCommand(SQL, SQLiteConnection)
                                ' The connection is opened after the command is built; the command
                                ' needs it open only at ExecuteNonQuery.
                                SQLiteConnection.Open()
                                DeleteSQLiteCommand.ExecuteNonQuery()
                                DeleteSQLiteCommand.Dispose()

                            End Using

                            ' Now write all our data back into the local database so the Agent will process them again once it has been restarted
                            For Each row As DataRow In ResetResultsDataTable.Rows

                                ' Opens a separate connection for each result row, so every insert
                                ' is committed on its own.
                                Using SQLiteConnection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                                    ' The twelve "?" placeholders are positional, so the
                                    ' AddWithValue calls below must follow the same order as this
                                    ' column list.
                                    SQL = "INSERT INTO [ResetResults] (ResetTaskQueueID, ExecutionTime, Outcome, ScriptName, ScriptResults, HostID, HostName, TaskID, Dependency, DependencyType, DependencyName, DependencyCount) "
                                    SQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                                    Dim SQLiteCommand As SQLiteCommand = New SQLiteCommand(SQLiteConnection)

                                    SQLiteCommand.CommandText = SQL
                                    SQLiteCommand.Parameters.AddWithValue("ResetTaskQueueID", row("ResetTaskQueueID").ToString) ' Convert to string as numbers can be very long
                                    SQLiteCommand.Parameters.AddWithValue("ExecutionTime", row("ExecutionTime").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("Outcome", row("Outcome").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("ScriptName", row("ScriptName").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("ScriptResults", row("ScriptResults").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("HostID", row("HostID").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("HostName", row("HostName").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("TaskID", row("TaskID").ToString)
                                    ' Dependency holds a Boolean in the results table and is
                                    ' stored as its text "True" or "False".
                                    SQLiteCommand.Parameters.AddWithValue("Dependency", row("Dependency").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("DependencyType", row("DependencyType").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("DependencyName", row("DependencyName").ToString)
                                    SQLiteCommand.Parameters.AddWithValue("DependencyCount", row("DependencyCount").ToString)

                                    SQLiteConnection.Open()
                                    SQLiteCommand.ExecuteNonQuery()
                                    SQLiteConnection.Close()

                                End Using

                            Next

                        End If

                    End If

                End If

                ' The response, the shared client and the two local tables are released.
                ' DependenciesDataTable was already disposed inside
                ' ProcessPendingResetTasksStage2.
                response.Dispose()
                client.Dispose()

                ResetTasksDataTable.Dispose()
                ScriptsDataTable.Dispose()

                ' Final clear of the flag for every path through the OK branch, including the
                ' empty-batch and no-scripts cases.
                GlobalSettings.PasswordResetInProgress = False
                Common.AddLogging("PasswordResets", "Finished querying for scheduled Password Resets.")

            Else

                ' A non-200 reply also resets ResetsTracking, so no earlier stored results are
                ' treated as pending.
                ResetsTracking.ResetsInProgress = "False"
                GlobalSettings.PasswordResetInProgress = False
                Common.AddLogging("PasswordResets", "API Call error for QueryPasswordResets = " + response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for QueryPasswordResets = " + response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()

            End If

        Catch ex As Exception

            ' Failures from HttpClient, decryption, SQLite or script execution all land here. The
            ' details go through LogHTTPException, and both progress flags are cleared.
            ResetsTracking.ResetsInProgress = "False"
            GlobalSettings.PasswordResetInProgress = False
            Common.LogHTTPException("QueryPasswordResets", ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Fetches every dependency for this site in a single GET and decrypts it the same way as the
    ''' task list. A non-200 reply returns the empty table built below, and exceptions are not
    ''' caught here but propagate to QueryPasswordResets.
    ''' </summary>
    Shared Function QueryDependencies() As DataTable

        ' Column layout the caller expects; it only survives when the API call fails, because a
        ' successful call replaces the table.
        Dim DependenciesDataTable As New DataTable
        DependenciesDataTable.Columns.Add("TaskID").DataType = GetType(System.Int32)
        DependenciesDataTable.Columns.Add("DependencyType")
        DependenciesDataTable.Columns.Add("DependencyName")
        DependenciesDataTable.Columns.Add("HostID")
        DependenciesDataTable.Columns.Add("PasswordID")
        DependenciesDataTable.Columns.Add("ScriptID")
        DependenciesDataTable.Columns.Add("ScriptName")
        DependenciesDataTable.Columns.Add("Script")
        DependenciesDataTable.Columns.Add("HostName")
        DependenciesDataTable.Columns.Add("SQLInstanceName")
        DependenciesDataTable.Columns.Add("DatabasePortNumber")
        DependenciesDataTable.Columns.Add("RemoteConnectionPortNumber")
        DependenciesDataTable.Columns.Add("OperatingSystem")
        DependenciesDataTable.Columns.Add("Inbuilt")
        DependenciesDataTable.Columns.Add("Template")

        Dim StartTime As Integer = 0

        StartTime = System.Environment.TickCount

        Dim AgentFolder As String = GlobalSettings.AgentFolder
        ' Uses the same base URL and SiteID as the task call, with the dependencies path.
        Dim APIURL As String = GlobalSettings.PasswordstateURL + "/remoteagentresets/dependencies/" + GlobalSettings.SiteID

        Dim client As New HttpClient()
        client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
        Dim response As HttpResponseMessage = client.GetAsync(APIURL).Result

        If response.StatusCode = System.Net.HttpStatusCode.OK Then
            ' Response text is hex, decoded to bytes, AES-decrypted, then parsed as a DataTable.
            DependenciesDataTable = JsonConvert.DeserializeObject(Of System.Data.DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))
        End If

        ' Disposed on both the success and the failure path before returning.
        response.Dispose()
        client.Dispose()

        Return DependenciesDataTable

    End Function

    ''' <summary>
    ''' Processes tasks in table order and returns one result row per attempt. Each task first gets
    ''' its main reset; only when that reset reports "Success" and the task's Dependencies value is
    ''' not "0" are its matching dependencies run. A failed dependency does not stop the
    ''' dependencies after it.
    ''' </summary>
    Shared Function ProcessPendingResetTasksStage2(ResetTasksQueueDataTable As DataTable, DependenciesDataTable As DataTable) As DataTable

        ' ResetTaskQueueID ties every row, main or dependency, back to its queue entry. TaskID is
        ' "0" for main rows and the dependency's TaskID for dependency rows.
        Dim ResetResultsDataTable As New DataTable
        ResetResultsDataTable.Columns.Add("ResetTaskQueueID").DataType = GetType(System.Int32)
        ResetResultsDataTable.Columns.Add("ExecutionTime")
        ResetResultsDataTable.Columns.Add("Outcome")
        ResetResultsDataTable.Columns.Add("ScriptName")      ' Used for display purposes only in the API result set
        ResetResultsDataTable.Columns.Add("ScriptResults")
        ResetResultsDataTable.Columns.Add("HostID")
        ResetResultsDataTable.Columns.Add("HostName")
        ResetResultsDataTable.Columns.Add("TaskID")          ' This field is the primary key for the Queue table we track Dependencies against
        ResetResultsDataTable.Columns.Add("Dependency")      ' If this is true then this is a dependency and not the direct account being reset 
        ResetResultsDataTable.Columns.Add("DependencyType")  ' For reporting purposes only
        ResetResultsDataTable.Columns.Add("DependencyName")  ' For reporting purposes only
        ResetResultsDataTable.Columns.Add("DependencyCount") ' For reporting purposes only

        For Each Row As DataRow In ResetTasksQueueDataTable.Rows

            ' Success starts True and carries the outcome of the main reset into the dependency
            ' check further down.
            Dim Results As String = ""
            Dim Success As Boolean = True

            ' Active Directory accounts are reset directly through the directory; every other
            ' account runs its PowerShell script on the target host.
            If Row("ADAccount") = "True" Then

                Dim StartTime As Integer = 0
                StartTime = System.Environment.TickCount
                If Success = True Then
                    ' The LDAP column selects plain Secure binding on the default port, or SSL on
                    ' port 636, inside SynchronizeAccount.
                    Results = SynchronizeAccount(Row("UserName").ToString, Row("Password").ToString, Row("FQDN").ToString, Row("ADDomainLDAP").ToString, Row("PrivilegedAccountUserName").ToString, Row("PrivilegedAccountPassword").ToString, Row("LDAP"))
                    ' TickCount milliseconds converted to seconds, e.g. 2,350 ms gives 2.35 and
                    ' the text "2.35 seconds".
                    Dim ElapsedTime As Double = (System.Environment.TickCount - StartTime) / 1000

                    ' SynchronizeAccount returns exactly "Success" or an exception message, so any
                    ' other text is a failure.
                    If Results = "Success" Then
                        Success = True
                        ' AD rows record HostID "0" and an empty HostName because no host is
                        ' contacted. DependencyCount copies the task's Dependencies value.
                        ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Success", Row("ScriptName").ToString, "", "0", "", "0", False, "", "", Row("Dependencies").ToString)
                    Else
                        Success = False
                        ' This text comes from the exception raised when the Invoke of SetPassword
                        ' fails inside the directory call, and is turned into a hint about the
                        ' privileged account's rights.
                        If Results.Contains("target of an invocation") Then
                            Results = "It appears the Privileged Account Credential being used for this reset does not have sufficient privileges to change the password. Please refer to the KB Article section Password Resets -> Known Errors in the Help Menu -> User Manual for more information."
                            ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Failure", Row("ScriptName").ToString, Results, "0", "", "0", False, "", "", Row("Dependencies").ToString)
                        ElseIf Results.Contains("Object reference not set to an instance of an object") Then
                            ' A search that found no account leaves objResults Nothing in
                            ' SynchronizeAccount, and GetDirectoryEntry on it fails with this text.
                            Results = "It appears the Active Directory account called " + Row("UserName").ToString + " for domain " + Row("FQDN").ToString + "  may not exist in Active Directory anymore."
                            ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Failure", Row("ScriptName").ToString, Results, "0", "", "0", False, "", "", Row("Dependencies").ToString)
                        Else
                            ' Any other message is stored unchanged as the script result.
                            ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Failure", Row("ScriptName").ToString, Results, "0", "", "0", False, "", "", Row("Dependencies").ToString)
                        End If
                    End If

                    ' The wait below runs for any task with dependencies, even when the AD reset
                    ' failed; the dependencies themselves are still skipped further down.
                    If Row("Dependencies") <> "0" Then

                        ' Let's make sure the user signs out of their session before resetting dependencies
                        If Not Row("DelayPasswordResetTasks").ToString = "0" Then
                            ' DelayPasswordResetTasks is in seconds, e.g. "30" sleeps 30,000 ms
                            ' before moving on.
                            System.Threading.Thread.Sleep(Row("DelayPasswordResetTasks") * 1000)
                        End If

                    End If
                End If

            Else

                Dim StartTime As Integer = 0
                StartTime = System.Environment.TickCount
                ' The main account passes an empty DependencyName. CInt needs numeric HostID and
                ' PasswordID text; an empty or non-numeric value throws, which ends the whole
                ' batch in the caller's Catch.
                Results = Common.RunPowerShellScript(UpdateScriptVariables(Row("ScriptID").ToString, Row("Script").ToString, CInt(Row("HostID").ToString), CInt(Row("PasswordID").ToString), Row("Title").ToString, Row("UserName").ToString, Row("URL").ToString, Row("Password").ToString, Row("OldPassword").ToString, Row("GenericField1").ToString, Row("GenericField2").ToString, Row("GenericField3").ToString, Row("GenericField4").ToString, Row("GenericField5").ToString, Row("GenericField6").ToString, Row("GenericField7").ToString, Row("GenericField8").ToString, Row("GenericField9").ToString, Row("GenericField10").ToString, Row("FQDN").ToString, Row("PrivilegedAccountUserName").ToString, Row("PrivilegedAccountPassword").ToString, Row("ADAccount"), Row("KeyType").ToString, Row("PassPhrase").ToString, Row("PrivateKey").ToString, Row("HostName").ToString, Row("SQLInstanceName").ToString, Row("DatabasePortNumber").ToString, Row("RemoteConnectionPortNumber").ToString, "", Row("OperatingSystem").ToString, Row("EnablePassword").ToString, Row("Inbuilt").ToString, Row("Template").ToString))
                ' Measures only the script run, not the placeholder substitution time spent inside
                ' UpdateScriptVariables.
                Dim ElapsedTime As Double = (System.Environment.TickCount - StartTime) / 1000

                If Results = "Success" Then
                    Success = True
                    ' Script-based rows record the host they ran against, unlike AD rows.
                    ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Success", Row("ScriptName").ToString, "", Row("HostID").ToString, Row("HostName").ToString, "0", False, "", "", Row("Dependencies").ToString)
                Else
                    Success = False
                    ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Failure", Row("ScriptName").ToString, Results, Row("HostID").ToString, Row("HostName").ToString, "0", False, "", "", Row("Dependencies").ToString)
                End If

            End If

            ' The "0" value means the task has no dependencies, so the dependency table is not
            ' scanned at all.
            If Not (Row("Dependencies").ToString = "0") Then

                If Success = True Then

                    ' Now check for dependencies to also reset
                    For Each dependency As DataRow In DependenciesDataTable.Rows

                        ' The dependency table holds entries for every task in the batch, so only
                        ' rows whose PasswordID matches this task are run.
                        If dependency("PasswordID") = Row("PasswordID") Then

                            ' Each dependency is timed separately so its result row shows its own
                            ' duration.
                            Dim StartTime As Integer = 0
                            StartTime = System.Environment.TickCount

                            ' If this is for a scheduled task, then the PrivilegedAccountUsername needs to be a combination of NetBIOS name, and the username, so let's prepare this here...
                            Dim UserName As String = Row("UserName").ToString
                            ' Worked example: an AD account "svc1" in NetBIOS domain "CORP"
                            ' becomes "CORP\svc1", while a local account on host
                            ' "web01.corp.local" becomes "web01\svc1", taken from the text before
                            ' the first dot.
                            If dependency("DependencyType").ToString = "Scheduled Task" Then
                                If Row("ADAccount") = "True" Then
                                    UserName = Row("ADDomainNetBIOS").ToString + "\" + Row("UserName").ToString
                                Else
                                    UserName = dependency("HostName").ToString.Split("."c)(0) + "\" + Row("UserName").ToString
                                End If
                            End If

                            ' Host, port, OS, script and template values come from the dependency
                            ' row; the account, password and privileged credentials come from the
                            ' parent task row.
                            Dim DependencyResults As String = Common.RunPowerShellScript(UpdateScriptVariables(dependency("ScriptID").ToString, dependency("Script").ToString, CInt(dependency("HostID").ToString), CInt(dependency("PasswordID").ToString), Row("Title").ToString, UserName, Row("URL").ToString, Row("Password").ToString, Row("OldPassword").ToString, Row("GenericField1").ToString, Row("GenericField2").ToString, Row("GenericField3").ToString, Row("GenericField4").ToString, Row("GenericField5").ToString, Row("GenericField6").ToString, Row("GenericField7").ToString, Row("GenericField8").ToString, Row("GenericField9").ToString, Row("GenericField10").ToString, Row("FQDN").ToString, Row("PrivilegedAccountUserName").ToString, Row("PrivilegedAccountPassword").ToString, Row("ADAccount"), Row("KeyType").ToString, Row("PassPhrase").ToString, Row("PrivateKey").ToString, dependency("HostName").ToString, dependency("SQLInstanceName").ToString, dependency("DatabasePortNumber").ToString, dependency("RemoteConnectionPortNumber").ToString, dependency("DependencyName"), dependency("OperatingSystem").ToString, Row("EnablePassword").ToString, dependency("Inbuilt").ToString, dependency("Template").ToString))

                            Dim ElapsedTime As Double = (System.Environment.TickCount - StartTime) / 1000

                            If DependencyResults = "Success" Then
                                Success = True
                                ' Dependency rows set Dependency True and DependencyCount "0", and
                                ' carry the dependency's type and name for reporting.
                                ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Success", dependency("ScriptName").ToString, "", dependency("HostID").ToString, dependency("HostName").ToString, dependency("TaskID").ToString, True, dependency("DependencyType").ToString, dependency("DependencyName").ToString, "0")
                            Else
                                ' Overwriting Success here has no effect on the loop, so the
                                ' remaining matching dependencies still run.
                                Success = False
                                ResetResultsDataTable.Rows.Add(Row("ResetTaskQueueID").ToString, ElapsedTime.ToString + " seconds", "Failure", dependency("ScriptName").ToString, DependencyResults, dependency("HostID").ToString, dependency("HostName").ToString, dependency("TaskID").ToString, True, dependency("DependencyType").ToString, dependency("DependencyName").ToString, "0")
                            End If

                        End If

                    Next

                End If

            End If

        Next

        ' Disposes both tables the caller passed in, so the caller must not use them after this
        ' returns.
        ResetTasksQueueDataTable.Dispose()
        DependenciesDataTable.Dispose()

        Return ResetResultsDataTable

    End Function

    ''' <summary>
    ''' Binds to the domain with the privileged credentials, finds the user by UPN or
    ''' sAMAccountName, and sets the new password with the SetPassword method, which does not need
    ''' the old one. Returns "Success", or the message of any exception raised along the way.
    ''' </summary>
    Shared Function SynchronizeAccount(UserName As String, NewPassword As String, FQDN As String, ADDomainLDAP As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, LDAP As Boolean) As String

        ' Stays "Success" unless the Catch replaces it with an error message.
        Dim ReturnMessage As String = "Success"

        Dim AuthenticationType As AuthenticationTypes = AuthenticationTypes.Secure
        Try

            ' When LDAP is False the bind uses SecureSocketsLayer on port 636, so "corp.example"
            ' becomes "corp.example:636". Otherwise Secure is used on the default port.
            If LDAP.ToString = "False" Then
                AuthenticationType = AuthenticationTypes.SecureSocketsLayer
                FQDN = FQDN + ":636"
            End If

            Using adsEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationType)

                ' The search is rooted at the bound entry, so it covers the domain that entry
                ' represents.
                Dim objSearcher As System.DirectoryServices.DirectorySearcher = New System.DirectoryServices.DirectorySearcher(adsEntry)

                ' If the username looks like an application ID, let's do the search on the UPN instead
                If UserName.Contains("@") = True Then
                    ' Escaping keeps filter syntax in the user name literal, e.g. "svc*" matches
                    ' only that exact name instead of every name starting with "svc".
                    objSearcher.Filter = "(userPrincipalName=" + EscapeLdapFilterValue(UserName) + ")"
                Else
                    objSearcher.Filter = "(SAMAccountName=" + EscapeLdapFilterValue(UserName) + ")"
                End If

                ' Only cn is requested, because the result is used just to reach the account's
                ' DirectoryEntry.
                objSearcher.PropertiesToLoad.Add("cn")
                ' FindOne takes the first match, so a user name that matches more than one object
                ' resets only one of them.
                Dim objResults As SearchResult = objSearcher.FindOne()

                ' If objResults is still nothing, then the requested resource could not be found. Either the username contains a typo, or it already has been deleted
                Dim DirectoryEntry As DirectoryEntry = objResults.GetDirectoryEntry
                ' Gives the found entry the same Secure or SSL mode as the search bind before the
                ' password call is made.
                DirectoryEntry.AuthenticationType = AuthenticationType

                Dim params = New Object() {NewPassword}
                ' Invoke passes the parameters array to the directory object's SetPassword method.
                DirectoryEntry.Invoke("SetPassword", params) ' Reset the password to something in AD first so we can logon and update the script to change the password
                DirectoryEntry.Close()
                DirectoryEntry = Nothing
                objSearcher.Dispose()
                objSearcher = Nothing

            End Using

        Catch ex As Exception

            ' Only the message text is kept, and the caller compares it against known phrases to
            ' pick a friendlier error.
            ReturnMessage = ex.Message.ToString

        End Try

        Return ReturnMessage

    End Function

    ''' <summary>
    ''' Replaces each LDAP filter metacharacter with a backslash and its two-digit hex code, leaving
    ''' every other character as it is. Worked example: "a(b)*" becomes "a\28b\29\2a".
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(Value As String) As String

        Dim Builder As New System.Text.StringBuilder
        For Each Character As Char In Value
            Select Case Character
                ' The backslash is escaped too, so an escape that was already in the input is not
                ' read as one.
                Case "\"c
                    Builder.Append("\5c")
                Case "*"c
                    Builder.Append("\2a")
                Case "("c
                    Builder.Append("\28")
                Case ")"c
                    Builder.Append("\29")
                Case ChrW(0)
                    Builder.Append("\00")
                Case Else
                    Builder.Append(Character)
            End Select
        Next
        Return Builder.ToString

    End Function

    ''' <summary>
    ''' Returns the script text with every known bracketed placeholder replaced by the task or
    ''' dependency values. Replace is case-sensitive and runs in sequence, so "[hostname]" is left
    ''' alone, and placeholder text inside an earlier inserted value is replaced by later steps.
    ''' </summary>
    Shared Function UpdateScriptVariables(ScriptID As String, Script As String, HostID As Integer, PasswordID As Integer, Title As String, UserName As String, URL As String, Password As String, OldPassword As String, GenericField1 As String, GenericField2 As String, GenericField3 As String, GenericField4 As String, GenericField5 As String, GenericField6 As String, GenericField7 As String, GenericField8 As String,
                                GenericField9 As String, GenericField10 As String, FQDN As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, ADAccount As Boolean, KeyType As String, PrivilegedAccountPassPhrase As String, PrivilegedAccountPrivateKey As String, HostName As String, SQLInstanceName As String, DatabasePortNumber As String, RemoteConnectionPortNumber As String, DependencyName As String, OperatingSystem As String, EnablePassword As String, Inbuilt As String, Template As String) As String

        Dim AgentFolder As String = GlobalSettings.AgentFolder

        ' An empty script means the local tables lack it, so a full table refresh runs
        ' synchronously with TableRefreshInProgress raised around it.
        If Script = "" Then
            Common.AddLogging("General", "It appears one or more scripts where missing from the local Agent database, so the Table Refresh process has been initiated.")
            GlobalSettings.TableRefreshInProgress = True
            TableMaintenance.AgentPoll_RefreshTables()
            GlobalSettings.TableRefreshInProgress = False
        End If

        ' Update the templated script (if needed) with the latest SSHCommands, SuccessConditions and ErrorConditions
        Dim UpdatedScript As String = Script
        ' Templated scripts first get their command and condition lists from SQLite before the
        ' common placeholders are filled.
        If Template = "True" Then
            UpdatedScript = UpdateTemplatedScriptParamaters(ScriptID, UpdatedScript)
        End If

        ' Now update all the variables in the script so we can process them
        UpdatedScript = Replace(UpdatedScript, "[HostName]", Common.EscapeSingleQuotes(HostName))
        ' [SQLInstanceName] and [ServiceName] both take the SQLInstanceName value.
        UpdatedScript = Replace(UpdatedScript, "[SQLInstanceName]", Common.EscapeSingleQuotes(SQLInstanceName))
        UpdatedScript = Replace(UpdatedScript, "[ServiceName]", Common.EscapeSingleQuotes(SQLInstanceName))
        UpdatedScript = Replace(UpdatedScript, "[DatabasePort]", Common.EscapeSingleQuotes(DatabasePortNumber))
        UpdatedScript = Replace(UpdatedScript, "[RemoteConnectionPort]", Common.EscapeSingleQuotes(RemoteConnectionPortNumber))
        UpdatedScript = Replace(UpdatedScript, "[DependencyName]", Common.EscapeSingleQuotes(DependencyName))
        ' The agent folder path is inserted as-is, so scripts can load files shipped with the
        ' agent.
        UpdatedScript = Replace(UpdatedScript, "[PasswordstateBinFolderPath]", AgentFolder)
        UpdatedScript = Replace(UpdatedScript, "[OperatingSystem]", Common.EscapeSingleQuotes(OperatingSystem))
        UpdatedScript = Replace(UpdatedScript, "[PrivilegedAccountUserName]", Common.EscapeSingleQuotes(PrivilegedAccountUserName))
        UpdatedScript = Replace(UpdatedScript, "[PrivilegedAccountPassword]", Common.EscapeSingleQuotes(PrivilegedAccountPassword))
        UpdatedScript = Replace(UpdatedScript, "[EnablePassword]", Common.EscapeSingleQuotes(EnablePassword))
        UpdatedScript = Replace(UpdatedScript, "[KeyType]", Common.EscapeSingleQuotes(KeyType))
        UpdatedScript = Replace(UpdatedScript, "[PrivilegedAccountPassPhrase]", Common.EscapeSingleQuotes(PrivilegedAccountPassPhrase))
        UpdatedScript = Replace(UpdatedScript, "[PrivilegedAccountPrivateKey]", Common.EscapeSingleQuotes(PrivilegedAccountPrivateKey))

        UpdatedScript = Replace(UpdatedScript, "[Title]", Common.EscapeSingleQuotes(Title))
        UpdatedScript = Replace(UpdatedScript, "[UserName]", Common.EscapeSingleQuotes(UserName))
        ' The task's Password column fills [NewPassword], and OldPassword fills [OldPassword].
        UpdatedScript = Replace(UpdatedScript, "[NewPassword]", Common.EscapeSingleQuotes(Password))
        UpdatedScript = Replace(UpdatedScript, "[OldPassword]", Common.EscapeSingleQuotes(OldPassword))
        UpdatedScript = Replace(UpdatedScript, "[URL]", Common.EscapeSingleQuotes(URL))
        UpdatedScript = Replace(UpdatedScript, "[FQDN]", Common.EscapeSingleQuotes(FQDN))

        UpdatedScript = Replace(UpdatedScript, "[GenericField1]", Common.EscapeSingleQuotes(GenericField1))
        UpdatedScript = Replace(UpdatedScript, "[GenericField2]", Common.EscapeSingleQuotes(GenericField2))
        UpdatedScript = Replace(UpdatedScript, "[GenericField3]", Common.EscapeSingleQuotes(GenericField3))
        UpdatedScript = Replace(UpdatedScript, "[GenericField4]", Common.EscapeSingleQuotes(GenericField4))
        UpdatedScript = Replace(UpdatedScript, "[GenericField5]", Common.EscapeSingleQuotes(GenericField5))
        UpdatedScript = Replace(UpdatedScript, "[GenericField6]", Common.EscapeSingleQuotes(GenericField6))
        UpdatedScript = Replace(UpdatedScript, "[GenericField7]", Common.EscapeSingleQuotes(GenericField7))
        UpdatedScript = Replace(UpdatedScript, "[GenericField8]", Common.EscapeSingleQuotes(GenericField8))
        UpdatedScript = Replace(UpdatedScript, "[GenericField9]", Common.EscapeSingleQuotes(GenericField9))
        UpdatedScript = Replace(UpdatedScript, "[GenericField10]", Common.EscapeSingleQuotes(GenericField10))

        ' The license placeholder is filled only for scripts flagged Inbuilt.
        If Inbuilt = "True" Then
            UpdatedScript = Replace(UpdatedScript, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
        End If

        ' Timeouts and the ODP.NET folder come from GlobalSettings, not from the task.
        UpdatedScript = Replace(UpdatedScript, "[OpenTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OpenTimeout))
        UpdatedScript = Replace(UpdatedScript, "[OperationTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OperationTimeout))
        UpdatedScript = Replace(UpdatedScript, "[ODPNETFolder]", Common.EscapeSingleQuotes(GlobalSettings.ODPNETFolder))

        Return UpdatedScript

    End Function

    ''' <summary>
    ''' Builds three delimited strings from the ScriptCommands and ScriptConditions tables for one
    ''' ScriptID and writes them into the [SSHCommands], [SuccessConditions] and [ErrorConditions]
    ''' placeholders. Worked example: commands ("enable","True") and ("conf t","False") give
    ''' "enable^^True~~conf t^^False".
    ''' </summary>
    Shared Function UpdateTemplatedScriptParamaters(ScriptID As String, UpdatedScript As String) As String

        Dim SQL As String = ""
        Dim SSHCommands As String = ""
        Dim SuccessConditions As String = ""
        Dim ErrorConditions As String = ""

        ' Now let's get the script conditions from the local database, as we'll be passing these into the script to be used for monitoring the CLI responses
        Using SQLiteConnection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
            SQLiteConnection.Open()

            SQL = "SELECT * "
            SQL += "FROM [ScriptCommands] "
            SQL += "WHERE (ScriptID = ?) "
            ' OrderIndex keeps the commands in the order they must run.
            SQL += "ORDER BY OrderIndex"

            Dim SQLiteCommand As SQLiteCommand = New SQLiteCommand(SQL, SQLiteConnection)
            ' ScriptID is bound as a parameter.
            SQLiteCommand.Parameters.AddWithValue("ScriptID", ScriptID)

            Dim SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()

            If SQLiteDataReader.HasRows Then
                While SQLiteDataReader.Read()

                    ' "^^" separates a command from its WaitForOutput value, and "~~" separates
                    ' entries.
                    SSHCommands = SSHCommands + SQLiteDataReader("Command").ToString + "^^" + SQLiteDataReader("WaitForOutput").ToString + "~~"

                End While

            End If
            SQLiteDataReader.Dispose()
            SQLiteCommand.Dispose()

        End Using

        ' Drops the trailing "~~"; an empty string stays empty because its length is not greater
        ' than 2.
        SSHCommands = TrimRightCharacters(SSHCommands, 2)


        Using SQLiteConnection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
            SQLiteConnection.Open()

            SQL = "SELECT * "
            SQL += "FROM [ScriptConditions] "
            SQL += "WHERE (ScriptID = ?) "
            ' ResultsType DESC groups the types, and ResultsMatch sorts the patterns
            ' alphabetically within each group.
            SQL += "ORDER BY ResultsType DESC, ResultsMatch"

            Dim SQLiteCommand As SQLiteCommand = New SQLiteCommand(SQL, SQLiteConnection)
            SQLiteCommand.Parameters.AddWithValue("ScriptID", ScriptID)

            Dim SQLiteDataReader As SQLiteDataReader = SQLiteCommand.ExecuteReader()

            If SQLiteDataReader.HasRows Then
                While SQLiteDataReader.Read()

                    ' Any ResultsType other than the exact text "Success Condition" is treated as
                    ' an error condition.
                    If SQLiteDataReader("ResultsType").ToString = "Success Condition" Then
                        SuccessConditions = SuccessConditions + SQLiteDataReader("ResultsMatch").ToString + "~~"
                    Else
                        ErrorConditions = ErrorConditions + SQLiteDataReader("ResultsMatch").ToString + "~~"
                    End If

                End While

            End If
            SQLiteDataReader.Dispose()
            SQLiteCommand.Dispose()

        End Using

        ' Each list loses its final "~~" in the same way as the command list.
        SuccessConditions = TrimRightCharacters(SuccessConditions, 2)
        ErrorConditions = TrimRightCharacters(ErrorConditions, 2)

        ' Values pass through EscapeSingleQuotes like the other placeholders in
        ' UpdateScriptVariables.
        UpdatedScript = Replace(UpdatedScript, "[SSHCommands]", Common.EscapeSingleQuotes(SSHCommands))
        UpdatedScript = Replace(UpdatedScript, "[SuccessConditions]", Common.EscapeSingleQuotes(SuccessConditions))
        UpdatedScript = Replace(UpdatedScript, "[ErrorConditions]", Common.EscapeSingleQuotes(ErrorConditions))

        Return UpdatedScript

    End Function

    ''' <summary>
    ''' Removes the last CharacterCount characters only when the string is longer than that count.
    ''' Worked example: "abc~~" with 2 gives "abc", while "~~" with 2 is returned unchanged.
    ''' </summary>
    Public Shared Function TrimRightCharacters(str As String, CharacterCount As Integer) As String

        Dim TrimmedString As String
        If str.Length > CharacterCount Then
            TrimmedString = str.Substring(0, str.Length - CharacterCount)
        Else
            TrimmedString = str
        End If
        Return TrimmedString

    End Function

End Class
End Namespace
