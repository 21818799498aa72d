' Fetches pending discovery jobs from the server's remote-agent API, runs each one locally and
' returns what it finds. QueryDiscoveryJobs decrypts the job list and refreshes the local hosts
' and OU tables. It then hands each row to one of four Process methods, chosen by JobType. Each
' Process method fills a stored PowerShell script or builds an LDAP search, gathers rows into a
' DataTable through its Query or Discover helper, and times the run. It then either posts the
' encrypted rows to the API or, when APIAlive fails, writes them to one SQLite table and records
' the job in DiscoveryJobTracking. A tracked job ID other than "0" stops later jobs from running,
' and GlobalSettings.DiscoveryInProgress and TableRefreshInProgress are the shared flags set
' around this work.
Namespace Passwordstate
''' <summary>
''' Has only Shared members and no fields, so the state that links one call to the next lives in
''' GlobalSettings, DiscoveryJobTracking and the agent's SQLite database.
''' </summary>
Public Class Discovery

    ''' <summary>
    ''' Runs one polling pass: a GET to the discovery jobs endpoint for this site, then each
    ''' returned job in order on the calling thread. DiscoveryInProgress is set for the whole pass
    ''' and cleared on every exit path, including the Catch. A non-OK status is logged and reported
    ''' to the API instead of thrown, and no job runs in that case.
    ''' </summary>
    Public Shared Sub QueryDiscoveryJobs()
        Try
            GlobalSettings.DiscoveryInProgress = True

            AddLogging("Discovery", "Starting querying for any new Discovery Jobs.")

            '************ Query API for Discovery Jobs to process ************
            Dim URI As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/discoveryjobs/" & GlobalSettings.SiteID

            Dim client As New System.Net.Http.HttpClient
            ' Every HTTP request in this class carries the APIChecksum header taken from
            ' GlobalSettings. The GET here and the POSTs in the Process methods each build their
            ' own HttpClient for this.
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            ' Result blocks this thread until the response arrives. A connection failure therefore
            ' surfaces as an exception in this method's Catch rather than as a status code.
            Dim response = client.GetAsync(URI).Result

            If response.StatusCode = Net.HttpStatusCode.OK Then ' Response from API call was good, so now import data into our SQLite database

                ' The body arrives as a hex string. ToHexBytes turns it into bytes, and
                ' AES_Decrypt returns the JSON text of the job list. This mirrors the
                ' ToHexString(AES_Encrypt(...)) step the Process methods use when posting results
                ' back.
                Dim decryptedData As String = AES_Decrypt(ToHexBytes(response.Content.ReadAsStringAsync.Result))
                ' Newtonsoft.Json maps a JSON array of objects to a DataTable, one column per
                ' property name. The dr("...") lookups below need columns such as JobType, FQDN
                ' and DiscoveryJobID to exist. A missing column throws ArgumentException, which
                ' ends the whole pass in the Catch below.
                Dim DiscoveryJobs As Data.DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Data.DataTable)(decryptedData)

                ' With an empty job list, the hosts and OU tables are not refreshed and control
                ' goes straight to disposal.
                If DiscoveryJobs.Rows.Count > 0 Then
                    'Pause regular table refreshes
                    GlobalSettings.TableRefreshInProgress = True

                    'Refresh Hosts table, as jobs could be performing discovery on specific tags
                    TableMaintenance.RefreshHostsTable(True)

                    'Refresh OUs list, as jobs will be performing discovery on these specific OUs
                    TableMaintenance.RefreshDiscoveryOUsTable(True)

                    'Restart regular table refreshes
                    GlobalSettings.TableRefreshInProgress = False

                    ' Jobs run one after another on this thread. An exception inside a Process
                    ' method's Try is caught there, so the loop moves on to the next row. Setup
                    ' calls a Process method makes before its Try, and the CBool and CInt
                    ' conversions in the calls below, throw into this method's Catch instead,
                    ' abandoning the remaining rows.
                    For Each dr As Data.DataRow In DiscoveryJobs.Rows
                        ' A job runs only while no earlier job's results are waiting for offline
                        ' delivery. Once a job stores its results offline and sets
                        ' DiscoveryJobTracking.DiscoveryJobID, every later row in this pass is
                        ' skipped without being logged.
                        If DiscoveryJobTracking.DiscoveryJobID = "0" Then
                            AddLogging("Discovery", "Started processing Discovery Job '" & dr("JobName").ToString & "'.")

                            ' The JobType comparisons are exact string matches. "Hosts",
                            ' "Dependencies" and "Active Directory Accounts" have their own
                            ' methods. Every other value, including the device, database, Linux
                            ' and Mac, and Windows local-admin job types, falls through to
                            ' ProcessAccountsDiscoveryJob.
                            If dr("JobType").ToString = "Hosts" Then ' Process Host Discovery Job
                                ' CBool and CInt convert the text forms of PopulateTagWithOU,
                                ' HostNotFound and LDAP. Text such as an empty string or "yes"
                                ' throws InvalidCastException here, before the job starts.
                                ProcessHostsDiscoveryJob(dr("DiscoveryJobID").ToString, CBool(dr("PopulateTagWithOU").ToString), dr("RemoteConnectionType").ToString, dr("RemoteConnectionPortNumber").ToString, dr("JobName").ToString, dr("JobDescription").ToString, dr("JobType").ToString, CInt(dr("HostNotFound").ToString), dr("FQDN").ToString, dr("OperatingSystems").ToString, dr("LastLogon").ToString, dr("PrivilegedAccountUserName").ToString, dr("PrivilegedAccountPassword").ToString, CBool(dr("LDAP").ToString))
                            ElseIf dr("JobType").ToString = "Dependencies" Then ' Process Dependency Discovery Job
                                ProcessDependenciesDiscoveryJob(dr("DiscoveryJobID").ToString, dr("JobName").ToString, dr("JobDescription").ToString, dr("JobType").ToString, dr("FQDN").ToString, dr("OperatingSystems").ToString, dr("PrivilegedAccountUserName").ToString, dr("PrivilegedAccountPassword").ToString, dr("PasswordListID").ToString, dr("IncHostName").ToString, dr("IncTagName").ToString, dr("ExcHostName").ToString, dr("ExcTagName").ToString, dr("ScriptID").ToString, dr("Title").ToString, dr("Description").ToString, dr("PasswordList").ToString, dr("TreePath").ToString, dr("DiscoverDependencies").ToString, dr("WindowsAccountTypeID").ToString, dr("ADAccountTypeID").ToString, dr("ADDomainNetBIOS").ToString)

                            ElseIf dr("JobType").ToString = "Active Directory Accounts" Then ' Process Active Directory Discovery Job
                                ProcessActiveDirectoryAccountsDiscoveryJob(dr("DiscoveryJobID").ToString, dr("JobName").ToString, dr("JobDescription").ToString, dr("JobType").ToString, dr("FQDN").ToString, dr("ADDomainNetBIOS").ToString, dr("PrivilegedAccountUserName").ToString, dr("PrivilegedAccountPassword").ToString, dr("PasswordListID").ToString, dr("AccountsToDiscover").ToString, dr("AccountsToExclude").ToString, dr("Title").ToString, dr("Description").ToString, dr("PasswordList").ToString, dr("TreePath").ToString, dr("OUs").ToString, dr("SecurityGroups").ToString)

                            Else ' Process Accounts Discovery Job
                                ' This branch takes any JobType not matched above.
                                ' ProcessAccountsDiscoveryJob then chooses its script from that
                                ' same JobType string.
                                ProcessAccountsDiscoveryJob(dr("DiscoveryJobID").ToString, CBool(dr("PopulateTagWithOU").ToString), dr("RemoteConnectionType").ToString, dr("RemoteConnectionPortNumber").ToString, dr("JobName").ToString, dr("JobDescription").ToString, dr("JobType").ToString, CInt(dr("HostNotFound").ToString), dr("FQDN").ToString, dr("OperatingSystems").ToString, dr("LastLogon").ToString, dr("PrivilegedAccountUserName").ToString, dr("PrivilegedAccountPassword").ToString, dr("EnablePassword").ToString, dr("PasswordListID").ToString, dr("IncHostName").ToString, dr("IncTagName").ToString, dr("ExcHostName").ToString, dr("ExcTagName").ToString, dr("ScriptID").ToString, dr("AccountsToDiscover").ToString, dr("AccountsToExclude").ToString, dr("AdminGroupName").ToString, dr("KeyType").ToString, dr("PassPhrase").ToString, dr("PrivateKey").ToString, dr("Title").ToString, dr("Description").ToString, dr("PasswordList").ToString, dr("TreePath").ToString)

                            End If
                            AddLogging("Discovery", "Finished processing Discovery Job '" & dr("JobName").ToString & "'.")
                        End If
                    Next
                End If

                response.Dispose()
                client.Dispose()
                DiscoveryJobs.Dispose()

                GlobalSettings.DiscoveryInProgress = False
                AddLogging("Discovery", "Finished querying for any new Discovery Jobs.")
            Else
                ' The tracked job ID is kept: it belongs to results stored offline, which the
                ' discovery retry timers still have to send.
                GlobalSettings.DiscoveryInProgress = False
                AddLogging("Discovery", "API Call error for QueryDiscoveryJobs = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
                ReportErrorBackToAPI("API Call error for QueryDiscoveryJobs = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
                response.Dispose()
                client.Dispose()
            End If
        Catch ex As Exception
            ' The tracked job ID is kept here too; a job that fails releases it in its own Catch.
            GlobalSettings.DiscoveryInProgress = False
            LogHTTPException("QueryDiscoveryJobs", ex, False)
        End Try
    End Sub


#Region "Active Directory Account Discovery"
    ''' <summary>
    ''' Runs one Active Directory account discovery job. It resolves the "Active Directory" account
    ''' type ID and fills the placeholders of the stored "Discover Active Directory Accounts"
    ''' script. QueryActiveDirectoryForAccountDiscovery then runs the script and shapes its output.
    ''' The resulting rows are posted, or stored in the AccountDiscoveryResults SQLite table,
    ''' following the same pattern as the other job kinds.
    ''' </summary>
    Public Shared Sub ProcessActiveDirectoryAccountsDiscoveryJob(DiscoveryJobID As String, JobName As String, JobDescription As String, JobType As String, FQDN As String, ADDomainNetBIOS As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, PasswordListID As String, AccountsToDiscover As String, AccountsToExclude As String, Title As String, Description As String, PasswordList As String, TreePath As String, OUs As String, SecurityGroups As String)
        Dim StartTime As Integer = 0
        ' The eight columns declared here mirror the columns of the SQLite INSERT below. The
        ' helper returns a table with the same layout, which replaces this instance before it is
        ' used.
        Dim Results As New Data.DataTable

        Results.Columns.Add("HostID")
        Results.Columns.Add("HostName")
        Results.Columns.Add("OperatingSystem")
        Results.Columns.Add("UserName")
        Results.Columns.Add("NewTitle")
        Results.Columns.Add("AccountTypeID")
        Results.Columns.Add("NewDescription")
        Results.Columns.Add("Results")

        ' Loaded before the Try, so a failure here propagates to QueryDiscoveryJobs rather than
        ' being handled by this job's Catch.
        Dim InbuiltAccountTypes As Data.DataTable = QueryInbuiltAccountTypes()

        Try
            StartTime = Environment.TickCount ' work out how long this all takes

            ' Looked up by account type name in the table just loaded. Every row this job produces
            ' carries this one ID, including error rows.
            Dim AccountTypeID As String = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Active Directory")
            Dim Script As String = QueryDiscoveryJobScript("Discover Active Directory Accounts")

            ' Check that a valid Password List is specificed, and the folder or Password List didn't get deleted by accident
            If PasswordListID = "0" Then
                AddLogging("Discovery", "The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                ReportErrorBackToAPI("The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                ' The job is abandoned before any script runs, so nothing is posted or stored for
                ' it. DiscoveryJobTracking stays at "0", so the next job in the pass can still
                ' run.
                Exit Sub
            End If

            ' Each credential, filter and domain value passes through EscapeSingleQuotes before it
            ' is spliced into the script text. VB's Replace substitutes every occurrence, so a
            ' token used several times in the script is filled everywhere it appears.
            Script = Replace(Script, "[PrivilegedAccountUserName]", EscapeSingleQuotes(PrivilegedAccountUserName))
            Script = Replace(Script, "[PrivilegedAccountPassword]", EscapeSingleQuotes(PrivilegedAccountPassword))
            Script = Replace(Script, "[AccountsToDiscover]", EscapeSingleQuotes(AccountsToDiscover))
            Script = Replace(Script, "[AccountsToExclude]", EscapeSingleQuotes(AccountsToExclude))
            Script = Replace(Script, "[DomainNetBIOS]", EscapeSingleQuotes(ADDomainNetBIOS))
            Script = Replace(Script, "[FQDN]", EscapeSingleQuotes(FQDN))
            Script = Replace(Script, "[OrganizationalUnit]", EscapeSingleQuotes(OUs))
            Script = Replace(Script, "[SecurityGroup]", EscapeSingleQuotes(SecurityGroups))

            ' The helper runs the script once for the whole domain; there is no per-host loop for
            ' this job kind.
            Results = QueryActiveDirectoryForAccountDiscovery(ADDomainNetBIOS, FQDN, Script, PasswordListID, PasswordList, TreePath, Title, Description, AccountTypeID)

            Dim ElapsedTime As String = ""
            ' Environment.TickCount counts milliseconds, so the difference divided by 1000 gives
            ' seconds. For example, 3,725,000 ms is 3725 s: 1 hour, 2 minutes and 5 seconds,
            ' written 01:02:05 once each part is padded to two digits.
            Dim spanTime = TimeSpan.FromSeconds((Environment.TickCount - StartTime) / 1000)
            ElapsedTime = spanTime.Hours.ToString.PadLeft(2, "0") & ":" & spanTime.Minutes.ToString.PadLeft(2, "0") & ":" & spanTime.Seconds.ToString.PadLeft(2, "0")


            ' APIAlive chooses the delivery path. When it returns True the rows are posted now.
            ' Otherwise they go to SQLite, along with the tracking fields that QueryDiscoveryJobs
            ' checks before running another job.
            If APIAlive() Then
                AddLogging("Discovery", "API Alive and about to send back results.")

                Dim Url As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/adaccountdiscovery/" & GlobalSettings.SiteID
                ' The rows are serialized to JSON, encrypted with AES_Encrypt and hex-encoded.
                ' They are then wrapped, with the elapsed time and the job ID, in an
                ' AgentPostResults object, and that object is serialized again as the JSON request
                ' body.
                Dim encryptedPost As String = ToHexString(AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(Results)))
                Dim apiPost As New AgentPostResults
                apiPost.EncryptedData = encryptedPost
                apiPost.ElapsedTime = ElapsedTime
                apiPost.DiscoveryJobID = DiscoveryJobID

                Dim content As New System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(apiPost), System.Text.Encoding.UTF8, "application/json")
                Dim client As New System.Net.Http.HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                Dim response = client.PostAsync(Url, content).Result
                ' A non-OK postback is logged and reported only. The rows are not written to
                ' SQLite on this path, and DiscoveryJobTracking is not set.
                If Not response.StatusCode = Net.HttpStatusCode.OK Then
                    AddLogging("Discovery", "ProcessActiveDirectoryAccountsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                    ReportErrorBackToAPI("ProcessActiveDirectoryAccountsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                End If

                GlobalSettings.DiscoveryInProgress = False
                client.Dispose()
            Else
                Dim SQLiteQuery As String = ""
                ' These three fields record which job the stored rows belong to, its type and its
                ' run time. Because DiscoveryJobID is no longer "0", QueryDiscoveryJobs skips the
                ' remaining jobs in its loop.
                DiscoveryJobTracking.DiscoveryJobID = DiscoveryJobID
                DiscoveryJobTracking.JobType = JobType
                DiscoveryJobTracking.ElapsedTime = ElapsedTime

                Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                    ' The table is emptied before inserting, so it holds only the rows of the job
                    ' being tracked now. The account discovery job kind writes to this same table.
                    SQLiteQuery = "DELETE FROM [AccountDiscoveryResults]"
                    Using cmd As New SQLite.SQLiteCommand(SQLiteQuery, dbcon)
                        dbcon.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                ' Each row opens its own connection for a single parameterised INSERT and closes
                ' it again. The positional ? markers are bound in the order the parameters are
                ' added, which matches the column list.
                For Each dr As Data.DataRow In Results.Rows ' Record details in local SQLite database ready to be returned to API when unlocked
                    Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQLiteQuery = "INSERT INTO [AccountDiscoveryResults] (HostID, HostName, OperatingSystem, UserName, NewTitle, AccountTypeID, NewDescription, Results) "
                        SQLiteQuery = SQLiteQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
                        Using cmd As New SQLite.SQLiteCommand(dbcon)
                            cmd.CommandText = SQLiteQuery
                            ' HostID, HostName and OperatingSystem are stored as "0" and empty
                            ' strings whatever the row holds, since this job kind produces domain
                            ' accounts rather than host accounts.
                            cmd.Parameters.AddWithValue("HostID", "0")
                            cmd.Parameters.AddWithValue("HostName", "")
                            cmd.Parameters.AddWithValue("OperatingSystem", "")
                            cmd.Parameters.AddWithValue("UserName", dr("UserName").ToString)
                            cmd.Parameters.AddWithValue("NewTitle", dr("NewTitle").ToString)
                            cmd.Parameters.AddWithValue("AccountTypeID", dr("AccountTypeID").ToString)
                            cmd.Parameters.AddWithValue("NewDescription", dr("NewDescription").ToString)
                            cmd.Parameters.AddWithValue("Results", dr("Results").ToString)

                            dbcon.Open()
                            cmd.ExecuteNonQuery()
                            dbcon.Close()
                        End Using
                    End Using
                Next
            End If

            Results.Clear()
            Results.Dispose()
            Results = Nothing

            InbuiltAccountTypes.Clear()
            InbuiltAccountTypes.Dispose()
            InbuiltAccountTypes = Nothing
        Catch ex As Exception
            Results.Clear()
            Results.Dispose()
            Results = Nothing

            InbuiltAccountTypes.Clear()
            InbuiltAccountTypes.Dispose()
            InbuiltAccountTypes = Nothing

            ' If the exception came during the offline save, after the tracking ID was set, this
            ' reset stops that half-written job from blocking later jobs.
            DiscoveryJobTracking.DiscoveryJobID = "0"
            GlobalSettings.DiscoveryInProgress = False
            LogHTTPException("QueryDiscoveryJobs", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the prepared script and turns its output into rows for the Active Directory job. The
    ''' output is classed by how it starts, ignoring case: text beginning "failure:" becomes one row
    ''' holding the text as it is. Any other text not beginning with "[" becomes one row prefixed
    ''' "Failure: ". A JSON array becomes one row per account. Error rows carry HostID "0" and the
    ''' account type ID, with every other field empty.
    ''' </summary>
    Public Shared Function QueryActiveDirectoryForAccountDiscovery(ByVal ADDomainNetBIOS As String, ByVal FQDN As String, ByVal Script As String, PasswordListID As String, ByVal PasswordList As String, ByVal TreePath As String, ByVal Title As String, ByVal Description As String, ByVal AccountTypeID As String) As Data.DataTable
        Dim adTitle As String = ""
        Dim adDescription As String = ""
        Dim AccountName As String = ""

        'Set up table for containing the Hosts to potentailly be processed
        Dim Results As New Data.DataTable

        Results.Columns.Add("HostID")
        Results.Columns.Add("HostName")
        Results.Columns.Add("OperatingSystem")
        Results.Columns.Add("UserName")
        Results.Columns.Add("NewTitle")
        Results.Columns.Add("AccountTypeID")
        Results.Columns.Add("NewDescription")
        Results.Columns.Add("Results")

        Dim output As String = ""
        output = RunPowerShellScript(Script)
        ' For example, "Failure: access denied" is kept unchanged, while "Exception calling Bind"
        ' becomes "Failure: Exception calling Bind". Empty output also takes the second branch,
        ' because its first character is not "[".
        If Left(output.ToLower, 8) = "failure:" Then
            Results.Rows.Add("0", "", "", "", "", AccountTypeID, "", output.ToString)
        ElseIf Not Left(output.ToLower, 1) = "[" Then
            Results.Rows.Add("0", "", "", "", "", AccountTypeID, "", "Failure: " & output.ToString)
        Else
            If Not output.ToString = "" Then
                ' The array's objects need a SamAccountName property; without it the lookup below
                ' throws, and the exception reaches the caller's Catch.
                Dim adAccounts As Data.DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Data.DataTable)(output)
                For Each dr2 As Data.DataRow In adAccounts.Rows
                    AccountName = dr2("SamAccountName").ToString
                    ' Tokens in the job's title and description templates are filled per account.
                    ' For example, the template "[UserName] ([DomainNetBIOS])" with account jsmith
                    ' and NetBIOS name CORP gives "jsmith (CORP)".
                    adTitle = Title.Replace("[UserName]", AccountName).Replace("[DomainNetBIOS]", ADDomainNetBIOS).Replace("[DomainFQDN]", FQDN)
                    adDescription = Description.Replace("[UserName]", AccountName).Replace("[DomainNetBIOS]", ADDomainNetBIOS).Replace("[DomainFQDN]", FQDN)

                    Dim PasswordListPath As String = ""
                    ' A root TreePath of "\" is joined without a second separator. So "\" with
                    ' list Servers gives "\Servers", while "\IT\Linux" with the same list gives
                    ' "\IT\Linux\Servers".
                    If TreePath = "\" Then
                        PasswordListPath = TreePath & PasswordList
                    Else
                        PasswordListPath = TreePath & "\" & PasswordList
                    End If

                    Results.Rows.Add("0", "", "", AccountName, adTitle, AccountTypeID, adDescription, "New account found and added to the Password List " & PasswordListPath & ".")
                Next
                adAccounts.Clear()
                adAccounts.Dispose()
                adAccounts = Nothing
            End If
        End If

        Return Results
    End Function
#End Region


#Region "Dependency Discovery"
    ''' <summary>
    ''' Runs one dependency discovery job. It selects hosts through the job's include and exclude
    ''' host and tag filters, runs the "Discover Windows Account Dependencies" script once per host,
    ''' and keeps the rows that name an account. Those rows are then posted, or stored in
    ''' DependencyDiscoveryResults. The reset script and both validation script IDs are looked up by
    ''' name before the Try, so a failure there propagates to QueryDiscoveryJobs.
    ''' </summary>
    Public Shared Sub ProcessDependenciesDiscoveryJob(DiscoveryJobID As String, JobName As String, JobDescription As String, JobType As String, FQDN As String, OperatingSystems As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, PasswordListID As String, IncHostName As String, IncTagName As String, ExcHostName As String, ExcTagName As String, ScriptID As String, Title As String, Description As String, PasswordList As String, TreePath As String, DiscoverDependencies As String, WindowsAccountTypeID As String, ADAccountTypeID As String, ADDomainNetBIOS As String)
        ' Call resetpasswords on ALL Hosts specified in this Tag that have not yet been previously processed

        Dim StartTime As Integer = 0
        ' With Dim a, b, c As New, VB gives each of the three variables its own new DataTable
        ' rather than one shared instance.
        Dim Hosts, DependencyData, DependencyDiscoveryResults As New Data.DataTable

        Hosts.Columns.Add("HostID").DataType = GetType(Integer)
        Hosts.Columns.Add("HostName")
        Hosts.Columns.Add("OperatingSystem")

        DependencyData.Columns.Add("HostID")
        DependencyData.Columns.Add("HostName")
        DependencyData.Columns.Add("OperatingSystem")
        DependencyData.Columns.Add("UserName")
        DependencyData.Columns.Add("NewTitle")
        DependencyData.Columns.Add("NewDescription")
        DependencyData.Columns.Add("AccountType")
        DependencyData.Columns.Add("AccountTypeID")
        DependencyData.Columns.Add("ValidationScriptID")
        DependencyData.Columns.Add("DependencyType")
        DependencyData.Columns.Add("DependencyName")
        DependencyData.Columns.Add("Results")

        DependencyDiscoveryResults.Columns.Add("HostID")
        DependencyDiscoveryResults.Columns.Add("HostName")
        DependencyDiscoveryResults.Columns.Add("OperatingSystem")
        DependencyDiscoveryResults.Columns.Add("UserName")
        DependencyDiscoveryResults.Columns.Add("NewTitle")
        DependencyDiscoveryResults.Columns.Add("NewDescription")
        DependencyDiscoveryResults.Columns.Add("AccountType")
        DependencyDiscoveryResults.Columns.Add("AccountTypeID")
        DependencyDiscoveryResults.Columns.Add("ValidationScriptID")
        DependencyDiscoveryResults.Columns.Add("DependencyType")
        DependencyDiscoveryResults.Columns.Add("DependencyName")
        DependencyDiscoveryResults.Columns.Add("Results")

        Dim WindowsADValidationScriptID As Integer = GetValidationScriptID("Validate Password for Active Directory Account", True)
        Dim WindowsLocalValidationScriptID As Integer = GetValidationScriptID("Validate Password for Windows Account", True)
        ' The ScriptID received from the job row is replaced here by the ID looked up for the
        ' "Reset Windows Password" script, and this ID is what gets passed to each host query.
        ScriptID = GetScriptID("Reset Windows Password", True)

        Try
            StartTime = Environment.TickCount ' work out how long this all takes

            ' The hosts are queried before the Password List check, so this query runs even for a
            ' job that is then abandoned.
            Hosts = QueryHostsToProcess(IncHostName, IncTagName, ExcHostName, ExcTagName, OperatingSystems, JobType)

            ' Check that a valid Password List is specificed, and the folder or Password List didn't get deleted by accident
            If PasswordListID = "0" Then
                AddLogging("Discovery", "The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                ReportErrorBackToAPI("The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                Exit Sub
            End If

            ' With no matching hosts, DependencyData stays empty but is still posted or stored.
            ' The server therefore still receives the job ID and the elapsed time.
            If Hosts.Rows.Count > 0 Then
                Dim Script As String = QueryDiscoveryJobScript("Discover Windows Account Dependencies")
                ' Only job-wide tokens are filled here. [HostName] stays in place and is filled by
                ' the helper on its own ByVal copy of the string, so this Script keeps the token
                ' for the next host.
                Script = Replace(Script, "[PrivilegedAccountUserName]", EscapeSingleQuotes(PrivilegedAccountUserName)) 'BugFix #258
                Script = Replace(Script, "[PrivilegedAccountPassword]", EscapeSingleQuotes(PrivilegedAccountPassword)) 'BugFix #258
                Script = Replace(Script, "[Dependencies]", EscapeSingleQuotes(DiscoverDependencies)) 'BugFix #258
                ' Both timeouts come from GlobalSettings and are the same for every host in the
                ' job.
                Script = Replace(Script, "[OpenTimeout]", EscapeSingleQuotes(GlobalSettings.OpenTimeout)) 'BugFix #258
                Script = Replace(Script, "[OperationTimeout]", EscapeSingleQuotes(GlobalSettings.OperationTimeout))

                For Each dr As Data.DataRow In Hosts.Rows
                    ' Each call returns a fresh table that replaces the previous host's results.
                    ' Rows are copied into DependencyData before the next host is queried.
                    DependencyDiscoveryResults = QueryHostForDependencyDiscovery(dr("HostID").ToString, dr("HostName").ToString, dr("OperatingSystem").ToString, Script, PasswordList, TreePath, Title, Description, ScriptID, WindowsADValidationScriptID, WindowsLocalValidationScriptID, WindowsAccountTypeID, ADAccountTypeID, ADDomainNetBIOS, FQDN)
                    For Each dr2 As Data.DataRow In DependencyDiscoveryResults.Rows
                        ' Only rows that name an account are kept. Per-host failure rows and "No
                        ' Dependencies found" rows carry an empty UserName, so they are not sent.
                        ' Unknown-account rows do carry the account name, so they are sent.
                        If Not dr2("UserName").ToString = "" Then
                            DependencyData.Rows.Add(dr2("HostID").ToString, dr2("HostName").ToString, dr2("OperatingSystem").ToString, dr2("UserName").ToString, dr2("NewTitle").ToString, dr2("NewDescription").ToString, dr2("AccountType").ToString, dr2("AccountTypeID").ToString, dr2("ValidationScriptID").ToString, dr2("DependencyType").ToString, dr2("DependencyName").ToString, dr2("Results").ToString)
                        End If
                    Next

                Next
            End If


            System.Threading.Thread.Sleep(1000) ' Sleep a little to avoid the situation where the discovery was so fast it could match the previous discovery date in database

            Dim ElapsedTime As String = ""
            Dim spanTime = TimeSpan.FromSeconds((Environment.TickCount - StartTime) / 1000)
            ElapsedTime = spanTime.Hours.ToString.PadLeft(2, "0") & ":" & spanTime.Minutes.ToString.PadLeft(2, "0") & ":" & spanTime.Seconds.ToString.PadLeft(2, "0")


            If APIAlive() Then
                AddLogging("Discovery", "API Alive and about to send back results.")

                Dim Url As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/dependencydiscovery/" & GlobalSettings.SiteID
                ' Same encrypt-and-wrap sequence as the other job kinds, posted to the
                ' dependencydiscovery endpoint with the twelve-column DependencyData.
                Dim encryptedPost As String = ToHexString(AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(DependencyData)))
                Dim apiPost As New AgentPostResults
                apiPost.EncryptedData = encryptedPost
                apiPost.ElapsedTime = ElapsedTime
                apiPost.DiscoveryJobID = DiscoveryJobID

                Dim content As New System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(apiPost), System.Text.Encoding.UTF8, "application/json")
                Dim client As New System.Net.Http.HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                Dim response = client.PostAsync(Url, content).Result
                If Not response.StatusCode = Net.HttpStatusCode.OK Then
                    AddLogging("Discovery", "ProcessDependenciesDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                    ReportErrorBackToAPI("ProcessDependenciesDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                End If

                GlobalSettings.DiscoveryInProgress = False
                client.Dispose()
            Else
                Dim SQLiteQuery As String = ""
                DiscoveryJobTracking.DiscoveryJobID = DiscoveryJobID
                DiscoveryJobTracking.JobType = JobType
                DiscoveryJobTracking.ElapsedTime = ElapsedTime

                Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                    ' Emptied first, so the table holds only the tracked job's dependency rows.
                    SQLiteQuery = "DELETE FROM [DependencyDiscoveryResults]"
                    Using cmd As New SQLite.SQLiteCommand(SQLiteQuery, dbcon)
                        dbcon.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                For Each dr As Data.DataRow In DependencyData.Rows ' Record details in local SQLite database ready to be returned to API when unlocked
                    Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQLiteQuery = "INSERT INTO [DependencyDiscoveryResults] (HostID, HostName, OperatingSystem, UserName, NewTitle, NewDescription, AccountType, AccountTypeID, ValidationScriptID, DependencyType, DependencyName, Results) "
                        SQLiteQuery = SQLiteQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        Using cmd As New SQLite.SQLiteCommand(dbcon)
                            cmd.CommandText = SQLiteQuery
                            cmd.Parameters.AddWithValue("HostID", dr("HostID").ToString)
                            cmd.Parameters.AddWithValue("HostName", dr("HostName").ToString)
                            cmd.Parameters.AddWithValue("OperatingSystem", dr("OperatingSystem").ToString)
                            cmd.Parameters.AddWithValue("UserName", dr("UserName").ToString)
                            cmd.Parameters.AddWithValue("NewTitle", dr("NewTitle").ToString)
                            cmd.Parameters.AddWithValue("NewDescription", dr("NewDescription").ToString)
                            cmd.Parameters.AddWithValue("AccountType", dr("AccountType").ToString)
                            cmd.Parameters.AddWithValue("AccountTypeID", dr("AccountTypeID").ToString)
                            cmd.Parameters.AddWithValue("ValidationScriptID", dr("ValidationScriptID").ToString)
                            cmd.Parameters.AddWithValue("DependencyType", dr("DependencyType").ToString)
                            cmd.Parameters.AddWithValue("DependencyName", dr("DependencyName").ToString)
                            cmd.Parameters.AddWithValue("Results", dr("Results").ToString)

                            dbcon.Open()
                            cmd.ExecuteNonQuery()
                            dbcon.Close()
                        End Using
                    End Using
                Next
            End If

            Hosts.Dispose()
            DependencyDiscoveryResults.Dispose()
            DependencyData.Dispose()
        Catch ex As Exception
            GlobalSettings.DiscoveryInProgress = False
            DiscoveryJobTracking.DiscoveryJobID = "0"
            LogHTTPException("ProcessDependenciesDiscoveryJob", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the dependency script against one host and classes each account it reports as local
    ''' Windows, Active Directory, or neither. Classification tries these tests in order: a ".\"
    ''' prefix; a prefix equal to the host's short name; a user@domain suffix equal to FQDN; a
    ''' prefix equal to the NetBIOS name or FQDN; and finally any name containing "\" on a host
    ''' whose name has no letters. A classified account takes the matching account type ID and
    ''' validation script ID.
    ''' </summary>
    Public Shared Function QueryHostForDependencyDiscovery(HostID As String, HostName As String, OperatingSystem As String, Script As String, PasswordList As String, TreePath As String, Title As String, Description As String, ScriptID As String, ADValidationScriptID As String, WindowsValidationScriptID As String, WindowsAccountTypeID As String, ADAccountTypeID As String, ADDomainNetBIOS As String, FQDN As String) As Data.DataTable
        Dim AccountName As String = ""
        Dim adTitle As String = ""
        Dim adDescription As String = ""
        Dim AccountType As String = ""
        Dim AccountTypeID As String = ""
        Dim ValidationScriptID As String = "0"

        'Set up table for containing the Hosts to potentailly be processed
        Dim DependencyData As New Data.DataTable

        DependencyData.Columns.Add("HostID")
        DependencyData.Columns.Add("HostName")
        DependencyData.Columns.Add("OperatingSystem")
        DependencyData.Columns.Add("UserName")
        DependencyData.Columns.Add("NewTitle")
        DependencyData.Columns.Add("NewDescription")
        DependencyData.Columns.Add("AccountType")
        DependencyData.Columns.Add("AccountTypeID")
        DependencyData.Columns.Add("ValidationScriptID")
        DependencyData.Columns.Add("DependencyType")
        DependencyData.Columns.Add("DependencyName")
        DependencyData.Columns.Add("Results")

        ' We intentionally  not worried about SqlInstanceName or RemotePortNumber for Database account discovery or PortNumber as most times the port numbers are set to their 
        '   defaults and no way to tell if they have been changed anyway, so best leaving blank so it is force people to think about them.
        Script = Replace(Script, "[HostName]", EscapeSingleQuotes(HostName))

        Dim output As String = ""
        output = RunPowerShellScript(Script)
        ' Output containing "Failure: No Dependencies found on Host" becomes an informational row
        ' that keeps the real HostID. Any other non-JSON output becomes a "Failure: " row with
        ' HostID "0", and empty output gets a fixed message.
        If Left(output.ToLower, 8) = "failure:" Or Not Left(output.ToLower, 1) = "[" Then
            If output.Contains("Failure: No Dependencies found on Host") Then
                DependencyData.Rows.Add(HostID, HostName, "", "", "", "", "", "", "", "", "", "No Dependencies found on Host '" & HostName & "'.")
            ElseIf Not Left(output.ToLower, 1) = "[" Then
                ' We could do with a little more help here when we get some of these kind of failures. Updating this for WinRM Setup - Support call #240
                If output.ToString = "" Then
                    DependencyData.Rows.Add("0", HostName, "", "", "", "", "", AccountTypeID, "", "", "", "Failure: There was not output returned from the execution of the PowerShell script.")
                Else
                    DependencyData.Rows.Add("0", HostName, "", "", "", "", "", AccountTypeID, "", "", "", "Failure: " & output.ToString)
                End If
            Else
                DependencyData.Rows.Add(HostID, HostName, "", "", "", "", "", "", "", "", "", output.ToString)
            End If
        Else
            Dim Accounts As Data.DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Data.DataTable)(output)
            For Each dr As Data.DataRow In Accounts.Rows
                ' Doubled backslashes in the reported name are collapsed first, so "CORP\\svc"
                ' becomes "CORP\svc" before the prefix tests below split on a single backslash.
                AccountName = dr("UserName").ToString.Replace("\\", "\")

                Dim MiscAccountReturnedInResults As Boolean = False

                ' Test one is a local account written with the dot prefix, e.g. ".\svc_backup"
                ' becomes Windows account "svc_backup". The match is Contains, so the prefix is
                ' removed wherever it appears in the name.
                If AccountName.Contains(".\") Then
                    AccountType = "Windows"
                    MiscAccountReturnedInResults = True
                    AccountTypeID = WindowsAccountTypeID
                    ValidationScriptID = WindowsValidationScriptID
                    AccountName = AccountName.Replace(".\", "")
                End If

                If AccountType = "" Then
                    Dim ShortHostName As String = ""
                    ' Test two compares the name's prefix with the host's short name, ignoring
                    ' case. For host "app01.corp.local" the short name is "app01", so "APP01\svc"
                    ' becomes local Windows account "svc".
                    If HostName.Contains(".") Then
                        ShortHostName = HostName.Split(".")(0)
                    Else
                        ShortHostName = HostName
                    End If
                    If AccountName.Contains("\") Then
                        Dim AccountNameParts As String() = AccountName.Split("\")
                        If ShortHostName.ToString.ToLower = AccountNameParts(0).ToString.ToLower Then
                            AccountType = "Windows"
                            MiscAccountReturnedInResults = True
                            AccountTypeID = WindowsAccountTypeID
                            ValidationScriptID = WindowsValidationScriptID
                            AccountName = AccountNameParts(1).ToString
                        End If
                    End If
                End If

                If AccountType = "" AndAlso AccountName.Contains("@") Then
                    MiscAccountReturnedInResults = True
                    Dim AccountNameParts As String() = AccountName.Split("@")
                    If AccountNameParts(1).ToString.ToLower = FQDN.ToLower Then
                        AccountType = "Active Directory"
                        AccountTypeID = ADAccountTypeID
                        ValidationScriptID = ADValidationScriptID
                        AccountName = AccountNameParts(0).ToString
                    End If
                End If

                ' Test four splits "CORP\svc" into "CORP" and "svc". It then compares the prefix
                ' with the NetBIOS name and, failing that, with the FQDN, both ignoring case. As
                ' with the "@" test, any name reaching this test is flagged, which keeps it out of
                ' the unknown-account row even when it stays unclassified.
                If AccountType = "" AndAlso AccountName.Contains("\") Then
                    MiscAccountReturnedInResults = True
                    Dim AccountNameParts As String() = AccountName.Split("\")
                    If AccountNameParts(0).ToString.ToLower = ADDomainNetBIOS.ToLower Then
                        AccountType = "Active Directory"
                        AccountTypeID = ADAccountTypeID
                        ValidationScriptID = ADValidationScriptID
                        AccountName = AccountNameParts(1).ToString
                    End If

                    If AccountType = "" AndAlso AccountNameParts(0).ToString.ToLower = FQDN.ToLower Then
                        AccountType = "Active Directory"
                        AccountTypeID = ADAccountTypeID
                        ValidationScriptID = ADValidationScriptID
                        AccountName = AccountNameParts(1).ToString
                    End If
                End If

                If AccountType = "" Then
                    If HostName.ToUpper = HostName.ToLower AndAlso AccountName.Contains("\") Then
                        Dim AccountNameParts As String() = AccountName.Split("\")
                        AccountType = "Windows"
                        MiscAccountReturnedInResults = True
                        AccountTypeID = WindowsAccountTypeID
                        ValidationScriptID = WindowsValidationScriptID
                        AccountName = AccountNameParts(1).ToString
                    End If
                End If


                ' The unknown-account row is added only for names that none of the tests flagged,
                ' which are names with neither "\" nor "@". It also requires a "Scheduled Task"
                ' dependency on a host whose OperatingSystem is exactly "Windows Server 2016" or
                ' "Windows 10".
                If Not MiscAccountReturnedInResults And AccountType = "" And dr("DependencyType").ToString = "Scheduled Task" And (OperatingSystem = "Windows Server 2016" Or OperatingSystem = "Windows 10") Then
                    Dim UnknownAccountMessage As String = ""
                    UnknownAccountMessage = "An account called '" & AccountName & "' was found for the Dependency Type of '" & dr("DependencyType").ToString & "' and Dependency Name called '" & dr("DependencyName").ToString & "', but it could not be determined if the account was a Domain or Local account. Please refer to KB Article in User Manual called 'Unknown Windows Dependency Accounts Discovered'."
                    DependencyData.Rows.Add(HostID, HostName, "", AccountName, "", "", "", "", "", "", "", UnknownAccountMessage)
                End If

                If AccountType <> "" Then
                    ' [UserName] is filled with the name as the script reported it, e.g.
                    ' "CORP\svc", not with the stripped AccountName. [HostName] is filled with the
                    ' full host name.
                    adTitle = Title.Replace("[UserName]", dr("UserName").ToString).Replace("[HostName]", HostName)
                    adDescription = Description.Replace("[UserName]", dr("UserName").ToString).Replace("[HostName]", HostName)


                    If AccountType = "Active Directory" Then
                        ' [DomainOrHostDescription] is the only token whose text depends on the
                        ' classification.
                        adDescription = adDescription.Replace("[DomainOrHostDescription]", "Active Directory Domain")
                    Else
                        adDescription = adDescription.Replace("[DomainOrHostDescription]", "Local Windows")
                    End If

                    Dim PasswordListPath As String = ""
                    If TreePath = "\" Then
                        PasswordListPath = TreePath & PasswordList
                    Else
                        PasswordListPath = TreePath & "\" & PasswordList
                    End If

                    ' A classified account without a DependencyType produces no row.
                    If Not dr("DependencyType").ToString = "" Then
                        DependencyData.Rows.Add(HostID, HostName, OperatingSystem, AccountName, adTitle, adDescription, AccountType, AccountTypeID, ValidationScriptID, dr("DependencyType").ToString, dr("DependencyName").ToString, "New Dependency and domain account found, and added to Passwordstate in the Password List " & PasswordListPath & ". The appropriate Password Reset Script has also be associated with the new record.")
                    End If
                End If
                ' Resetting these after every account is what lets the AccountType = "" tests
                ' start afresh for the next row. Without it, one classified account would carry
                ' its type and IDs into every later account on the same host.
                AccountType = ""
                AccountTypeID = "0"
                ValidationScriptID = "0"

            Next
        End If

        Return DependencyData
    End Function
#End Region


#Region "Account Discovery"
    ''' <summary>
    ''' Runs one account discovery job for network devices, databases, Linux or Mac hosts, or
    ''' Windows local administrators. It selects hosts and picks the stored script by JobType.
    ''' Job-wide tokens are filled once and host tokens per host, then the account type ID is
    ''' resolved and QueryHostForAccountDiscovery gathers each host's rows. Rows with a user name,
    ''' and failure rows without one, are kept, then posted or stored in AccountDiscoveryResults.
    ''' </summary>
    Public Shared Sub ProcessAccountsDiscoveryJob(DiscoveryJobID As String, PopulateTagWithOU As Boolean, RemoteConnectionType As String, RemoteConnectionPortNumber As String, JobName As String, JobDescription As String, JobType As String, HostNotFound As Integer, FQDN As String, OperatingSystems As String, LastLogon As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, EnablePassword As String, PasswordListID As String, IncHostName As String, IncTagName As String, ExcHostName As String, ExcTagName As String, ScriptID As String, AccountsToDiscover As String, AccountsToExclude As String, AdminGroupName As String, KeyType As String, PassPhrase As String, PrivateKey As String, Title As String, Description As String, PasswordList As String, TreePath As String)

        Dim StartTime As Integer = 0
        Dim AgentFolder As String = GlobalSettings.AgentFolder

        Dim Hosts, AccountDiscoveryData, AccountDiscoveryResults As New Data.DataTable
        Dim InbuiltAccountTypes As Data.DataTable

        Hosts.Columns.Add("HostID").DataType = GetType(Integer)
        Hosts.Columns.Add("HostName")
        Hosts.Columns.Add("OperatingSystem")
        ' The per-host loop reads DatabasePortNumber, SQLInstanceName and
        ' RemoteConnectionPortNumber from each row, so the table returned by QueryHostsToProcess
        ' must have these columns or the lookup throws.
        Hosts.Columns.Add("DatabasePortNumber")
        Hosts.Columns.Add("SQLInstanceName")
        Hosts.Columns.Add("RemoteConnectionPortNumber")

        AccountDiscoveryData.Columns.Add("HostID")
        AccountDiscoveryData.Columns.Add("HostName")
        AccountDiscoveryData.Columns.Add("OperatingSystem")
        AccountDiscoveryData.Columns.Add("UserName")
        AccountDiscoveryData.Columns.Add("NewTitle")
        AccountDiscoveryData.Columns.Add("AccountTypeID")
        AccountDiscoveryData.Columns.Add("NewDescription")
        AccountDiscoveryData.Columns.Add("Results")

        AccountDiscoveryResults.Columns.Add("HostID")
        AccountDiscoveryResults.Columns.Add("HostName")
        AccountDiscoveryResults.Columns.Add("OperatingSystem")
        AccountDiscoveryResults.Columns.Add("UserName")
        AccountDiscoveryResults.Columns.Add("NewTitle")
        AccountDiscoveryResults.Columns.Add("AccountTypeID")
        AccountDiscoveryResults.Columns.Add("NewDescription")
        AccountDiscoveryResults.Columns.Add("Results")

        ' Loaded before the Try, so a failure here reaches QueryDiscoveryJobs' Catch instead of
        ' this job's.
        InbuiltAccountTypes = QueryInbuiltAccountTypes()

        Try
            StartTime = Environment.TickCount ' work out how long this all takes

            QueryPasswordResetScriptName(ScriptID)

            Hosts = QueryHostsToProcess(IncHostName, IncTagName, ExcHostName, ExcTagName, OperatingSystems, JobType)

            ' Check that a valid Password List is specificed, and the folder or Password List didn't get deleted by accident
            If PasswordListID = "0" Then
                AddLogging("Discovery", "The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                ReportErrorBackToAPI("The Password List previously associated with the Discovery Job '" & JobName & "' has been deleted, preventing this Discovery Jobs from executing.")
                Exit Sub
            End If

            If Hosts.Rows.Count > 0 Then
                Dim Script As String = ""

                ' Each JobType maps to a stored script of the same name prefixed "Discover"; the
                ' Linux and Mac entry differs only in the case of "and". A JobType with no Case
                ' leaves Script empty.
                Select Case JobType
                    Case "Cisco IOS Accounts"
                        Script = QueryDiscoveryJobScript("Discover Cisco IOS Accounts")
                    Case "HP H3C Accounts"
                        Script = QueryDiscoveryJobScript("Discover HP H3C Accounts")
                    Case "Fortigate Accounts"
                        Script = QueryDiscoveryJobScript("Discover Fortigate Accounts")
                    Case "Juniper Junos Accounts"
                        Script = QueryDiscoveryJobScript("Discover Juniper Junos Accounts")
                    Case "Linux And Mac Accounts"
                        Script = QueryDiscoveryJobScript("Discover Linux and Mac Accounts")
                    Case "MariaDB Database Accounts"
                        Script = QueryDiscoveryJobScript("Discover MariaDB Database Accounts")
                    Case "MS SQL Database Accounts"
                        Script = QueryDiscoveryJobScript("Discover MS SQL Database Accounts")
                    Case "MySQL Database Accounts"
                        Script = QueryDiscoveryJobScript("Discover MySQL Database Accounts")
                    Case "Oracle Database Accounts"
                        Script = QueryDiscoveryJobScript("Discover Oracle Database Accounts")
                    Case "PostgreSQL Database Accounts"
                        Script = QueryDiscoveryJobScript("Discover PostgreSQL Database Accounts")
                    Case "SonicWALL Accounts"
                        Script = QueryDiscoveryJobScript("Discover SonicWALL Accounts")
                    Case "Windows Local Admin Accounts"
                        Script = QueryDiscoveryJobScript("Discover Windows Local Admin Accounts")
                End Select

                ' These tokens have the same value for every host, so they are filled once, before
                ' the host loop, on the shared Script.
                Script = Replace(Script, "[PrivilegedAccountUserName]", EscapeSingleQuotes(PrivilegedAccountUserName)) 'BugFix #258
                Script = Replace(Script, "[PrivilegedAccountPassword]", EscapeSingleQuotes(PrivilegedAccountPassword)) 'BugFix #258
                Script = Replace(Script, "[EnablePassword]", EscapeSingleQuotes(EnablePassword)) 'BugFix #258
                Script = Replace(Script, "[AccountsToDiscover]", EscapeSingleQuotes(AccountsToDiscover)) 'BugFix #409
                Script = Replace(Script, "[AccountsToExclude]", EscapeSingleQuotes(AccountsToExclude)) 'BugFix #409
                Script = Replace(Script, "[AdminGroupName]", EscapeSingleQuotes(AdminGroupName)) 'BugFix #409
                Script = Replace(Script, "[OpenTimeout]", EscapeSingleQuotes(GlobalSettings.OpenTimeout)) 'BugFix #258
                Script = Replace(Script, "[OperationTimeout]", EscapeSingleQuotes(GlobalSettings.OperationTimeout))
                ' The agent folder path is the only value here substituted without
                ' EscapeSingleQuotes.
                Script = Replace(Script, "[PasswordstateBinFolderPath]", AgentFolder)
                Script = Replace(Script, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
                Script = Replace(Script, "[KeyType]", EscapeSingleQuotes(KeyType)) 'BugFix #409
                Script = Replace(Script, "[PrivilegedAccountPassPhrase]", EscapeSingleQuotes(PassPhrase)) 'BugFix #409
                Script = Replace(Script, "[PrivilegedAccountPrivateKey]", EscapeSingleQuotes(PrivateKey)) 'BugFix #409
                Script = Replace(Script, "[ODPNETFolder]", EscapeSingleQuotes(GlobalSettings.ODPNETFolder)) 'BugFix #409

                For Each dr As Data.DataRow In Hosts.Rows
                    ' Each host gets its own copy, so the next host's values find the tokens again.
                    Dim HostScript As String = Replace(Script, "[DatabasePort]", EscapeSingleQuotes(dr("DatabasePortNumber").ToString))
                    HostScript = Replace(HostScript, "[SQLInstanceName]", EscapeSingleQuotes(dr("SQLInstanceName").ToString))
                    HostScript = Replace(HostScript, "[RemoteConnectionPort]", EscapeSingleQuotes(dr("RemoteConnectionPortNumber").ToString))
                    HostScript = Replace(HostScript, "[OperatingSystem]", EscapeSingleQuotes(dr("OperatingSystem").ToString))
                    ' [ServiceName] is filled from the same SQLInstanceName column as
                    ' [SQLInstanceName], so a script can use either token for that value.
                    HostScript = Replace(HostScript, "[ServiceName]", EscapeSingleQuotes(dr("SQLInstanceName").ToString))

                    Dim AccountTypeID As String = ""
                    ' Host OS names don't always equal account type names. For example, "RedHat
                    ' Enterprise Linux" looks up "RedHat Linux", and "Open SuSE" looks up "Open
                    ' SUSE". An OS not listed leaves AccountTypeID empty unless a job-type rule
                    ' below sets it.
                    Select Case dr("OperatingSystem").ToString
                        Case "CentOS"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "CentOS")
                        Case "Debian"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Debian")
                        Case "Fedora"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Fedora")
                        Case "Mac OS X"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Mac OS X")
                        Case "Mint"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Mint")
                        Case "Open SuSE"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Open SUSE")
                        Case "Oracle Enterprise Linux"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Oracle Linux")
                        Case "RedHat Enterprise Linux"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "RedHat Linux")
                        Case "Scientific Linux"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Scientific Linux")
                        Case "SUSE Linux Enterprise Desktop"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "SUSE Enterprise Desktop")
                        Case "SUSE Linux Enterprise Server"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "SUSE Enterprise Server")
                        Case "Ubuntu"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Ubuntu")
                        Case "VMware ESX"
                            AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "VMware ESX")
                    End Select

                    ' These job-type checks run after the OS mapping and overwrite it. For device,
                    ' database and Windows local-admin jobs the job type decides the account type,
                    ' so only the Linux and Mac job keeps the OS-based ID.
                    If JobType = "Cisco IOS Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Cisco IOS")
                    End If
                    If JobType = "Fortigate Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Fortigate")
                    End If
                    If JobType = "Juniper Junos Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Juniper Junos")
                    End If
                    If JobType = "HP H3C Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "HP H3C")
                    End If
                    If JobType = "Windows Local Admin Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Windows")
                    End If
                    If JobType = "MySQL Database Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "MySQL Server")
                    End If
                    If JobType = "MS SQL Database Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "MS SQL Server")
                    End If
                    If JobType = "Oracle Database Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "Oracle DB Server")
                    End If
                    If JobType = "MariaDB Database Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "MariaDB")
                    End If
                    If JobType = "PostgreSQL Database Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "PostgreSQL")
                    End If
                    If JobType = "SonicWALL Accounts" Then
                        AccountTypeID = QueryAccountTypeIDByAccountType(InbuiltAccountTypes, "SonicWALL")
                    End If

                    ' HostScript still holds [HostName], which the helper fills. AccountTypeID is
                    ' stamped onto every row the helper returns, including its error rows.
                    AccountDiscoveryResults = QueryHostForAccountDiscovery(dr("HostID").ToString, dr("HostName").ToString, dr("OperatingSystem").ToString, Title, Description, HostScript, PasswordList, TreePath, AccountTypeID)
                    For Each dr2 As Data.DataRow In AccountDiscoveryResults.Rows
                        ' A row without a user name is kept only if its Results mention "failure",
                        ' ignoring case, and then only HostID, HostName and Results are copied. A
                        ' blank row from a successful but empty result is dropped. Rows with a
                        ' user name are copied whole.
                        If dr2("UserName").ToString = "" And dr2("Results").ToString.ToLower.Contains("failure") Then
                            'If No User Name is returned, but this was an error then record the error back to Passwordstate
                            AccountDiscoveryData.Rows.Add(dr2("HostID").ToString, dr2("HostName").ToString, "", "", "", "", "", dr2("Results").ToString)

                        ElseIf Not dr2("UserName").ToString = "" Then
                            AccountDiscoveryData.Rows.Add(dr2("HostID").ToString, dr2("HostName").ToString, dr2("OperatingSystem").ToString, dr2("UserName").ToString, dr2("NewTitle").ToString, dr2("AccountTypeID").ToString, dr2("NewDescription").ToString, dr2("Results").ToString)
                        End If
                    Next
                Next

            End If

            System.Threading.Thread.Sleep(1000) ' Sleep a little to avoid the situation where the discovery was so fast it could match the previous discovery date in database

            Dim ElapsedTime As String = ""
            Dim spanTime = TimeSpan.FromSeconds((Environment.TickCount - StartTime) / 1000)
            ElapsedTime = spanTime.Hours.ToString.PadLeft(2, "0") & ":" & spanTime.Minutes.ToString.PadLeft(2, "0") & ":" & spanTime.Seconds.ToString.PadLeft(2, "0")


            If APIAlive() Then
                AddLogging("Discovery", "API Alive and about to send back results.")

                Dim Url As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/accountdiscovery/" & GlobalSettings.SiteID
                ' Same encrypt-and-wrap sequence as the other job kinds, posted to the
                ' accountdiscovery endpoint with the eight-column AccountDiscoveryData.
                Dim encryptedPost As String = ToHexString(AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(AccountDiscoveryData)))
                Dim apiPost As New AgentPostResults
                apiPost.EncryptedData = encryptedPost
                apiPost.ElapsedTime = ElapsedTime
                apiPost.DiscoveryJobID = DiscoveryJobID

                Dim content As New System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(apiPost), System.Text.Encoding.UTF8, "application/json")
                Dim client As New System.Net.Http.HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                Dim response = client.PostAsync(Url, content).Result
                If Not response.StatusCode = Net.HttpStatusCode.OK Then
                    AddLogging("Discovery", "ProcessAccountsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                    ReportErrorBackToAPI("ProcessAccountsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                End If

                GlobalSettings.DiscoveryInProgress = False
                client.Dispose()
            Else
                Dim SQLiteQuery As String = ""
                DiscoveryJobTracking.DiscoveryJobID = DiscoveryJobID
                DiscoveryJobTracking.JobType = JobType
                DiscoveryJobTracking.ElapsedTime = ElapsedTime

                Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                    ' The Active Directory account job writes to this same table, and each of the
                    ' two job kinds empties it before inserting its own rows.
                    SQLiteQuery = "DELETE FROM [AccountDiscoveryResults]"
                    Using cmd As New SQLite.SQLiteCommand(SQLiteQuery, dbcon)
                        dbcon.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                For Each dr As Data.DataRow In AccountDiscoveryData.Rows ' Record details in local SQLite database ready to be returned to API when unlocked
                    Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQLiteQuery = "INSERT INTO [AccountDiscoveryResults] (HostID, HostName, OperatingSystem, UserName, NewTitle, AccountTypeID, NewDescription, Results) "
                        SQLiteQuery = SQLiteQuery & "VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
                        Using cmd As New SQLite.SQLiteCommand(dbcon)
                            cmd.CommandText = SQLiteQuery
                            cmd.Parameters.AddWithValue("HostID", dr("HostID").ToString)
                            cmd.Parameters.AddWithValue("HostName", dr("HostName").ToString)
                            cmd.Parameters.AddWithValue("OperatingSystem", dr("OperatingSystem").ToString)
                            cmd.Parameters.AddWithValue("UserName", dr("UserName").ToString)
                            cmd.Parameters.AddWithValue("NewTitle", dr("NewTitle").ToString)
                            cmd.Parameters.AddWithValue("AccountTypeID", dr("AccountTypeID").ToString)
                            cmd.Parameters.AddWithValue("NewDescription", dr("NewDescription").ToString)
                            cmd.Parameters.AddWithValue("Results", dr("Results").ToString)

                            dbcon.Open()
                            cmd.ExecuteNonQuery()
                            dbcon.Close()
                        End Using
                    End Using
                Next
            End If

            Hosts.Dispose()
            AccountDiscoveryResults.Dispose()
            AccountDiscoveryData.Dispose()
        Catch ex As Exception
            DiscoveryJobTracking.DiscoveryJobID = "0"
            GlobalSettings.DiscoveryInProgress = False
            LogHTTPException("ProcessAccountsDiscoveryJob", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills [HostName] in this host's ByVal copy of the script, runs the script, and turns the
    ''' output into rows. Text starting "failure:" and other non-JSON text each become one error row
    ''' with HostID "0"; empty output gets a fixed message. A JSON array gives one row per UserName
    ''' with the title and description filled in, and every row carries the caller's AccountTypeID.
    ''' </summary>
    Public Shared Function QueryHostForAccountDiscovery(HostID As String, HostName As String, OperatingSystem As String, Title As String, Description As String, Script As String, PasswordList As String, TreePath As String, AccountTypeID As String) As Data.DataTable
        Dim adTitle As String = ""
        Dim adDescription As String = ""

        'Set up table for containing the Hosts to potentially be processed
        Dim AccountDiscoveryData As New Data.DataTable

        AccountDiscoveryData.Columns.Add("HostID")
        AccountDiscoveryData.Columns.Add("HostName")
        AccountDiscoveryData.Columns.Add("OperatingSystem")
        AccountDiscoveryData.Columns.Add("UserName")
        AccountDiscoveryData.Columns.Add("NewTitle")
        AccountDiscoveryData.Columns.Add("AccountTypeID")
        AccountDiscoveryData.Columns.Add("NewDescription")
        AccountDiscoveryData.Columns.Add("Results")

        ' We intentionally are not worried about SqlInstanceName or RemotePortNumber for Database account discovery or PortNumber as most times the port numbers are set to their defaults and
        '   no way to tell if they have been changed anyway, so best leaving blank so it is force people to think about them.
        Script = Replace(Script, "[HostName]", EscapeSingleQuotes(HostName))

        Dim output As String = ""
        output = RunPowerShellScript(Script)
        If Left(output.ToLower, 8) = "failure:" Then
            AccountDiscoveryData.Rows.Add("0", HostName, "", "", "", AccountTypeID, "", output.ToString)
        ElseIf Not Left(output.ToLower, 1) = "[" Then
            ' We could do with a little more help here when we get some of these kind of failures. Updating this for WinRM Setup - Support call #240
            If output.ToString = "" Then
                AccountDiscoveryData.Rows.Add("0", HostName, "", "", "", AccountTypeID, "", "Failure: There was not output returned from the execution of the PowerShell script.")
            Else
                AccountDiscoveryData.Rows.Add("0", HostName, "", "", "", AccountTypeID, "", "Failure: " & output.ToString)
            End If
        ElseIf Not output.ToString = "" Then
            ' The array's objects need a UserName property, which fills both the row's UserName
            ' and the [UserName] token.
            Dim adAccounts As Data.DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Data.DataTable)(output)
            For Each dr2 As Data.DataRow In adAccounts.Rows
                Dim ShortHostName As String = ""
                If HostName.ToUpper = HostName.ToLower Then
                    ShortHostName = HostName
                Else
                    ShortHostName = HostName.Split(".")(0)
                End If

                ' The title gets the short host name, while the description gets the full one. For
                ' host "web01.corp.local" and template "[UserName] on [HostName]", the title reads
                ' "root on web01" and the description "root on web01.corp.local".
                adTitle = Title.Replace("[UserName]", dr2("UserName").ToString).Replace("[HostName]", ShortHostName)
                adDescription = Description.Replace("[UserName]", dr2("UserName").ToString).Replace("[HostName]", HostName)

                Dim PasswordListPath As String = ""
                If TreePath = "\" Then
                    PasswordListPath = TreePath & PasswordList
                Else
                    PasswordListPath = TreePath & "\" & PasswordList
                End If

                AccountDiscoveryData.Rows.Add(HostID, HostName, OperatingSystem, dr2("UserName").ToString, adTitle, AccountTypeID, adDescription, "New account found and added to the Password List " & PasswordListPath & ". The appropriate Password Reset Script has also be associated with this record.")
            Next
        End If

        Return AccountDiscoveryData
    End Function
#End Region


#Region "Host Discovery"
    ''' <summary>
    ''' Runs one host discovery job. For each OU recorded against the job, DiscoverHosts searches
    ''' Active Directory, and the rows are merged into Hosts. Hosts is then posted, or stored in
    ''' HostDiscoveryResults. Unlike the other job kinds, this one has no Password List check and no
    ''' PowerShell script.
    ''' </summary>
    Public Shared Sub ProcessHostsDiscoveryJob(DiscoveryJobID As String, PopulateTagWithOU As Boolean, RemoteConnectionType As String, RemoteConnectionPortNumber As String, JobName As String, JobDescription As String, JobType As String, HostNotFound As Integer, FQDN As String, OperatingSystems As String, LastLogon As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, LDAP As Boolean)

        ' Query Active Directory for all the Hosts that match the Discovery Job criteria

        ' then once all that is done, need to call an API method on the Passwordstate server for the following:
        '   checking to see if the host does alreday exist, and returning their ID and current tag value
        '   Figuring out which ones need to be added and deleted using the host not found on data discovery column
        '   3rd method to add/update hosts and so forth


        Dim Hosts, DiscoveryResults As New Data.DataTable

        Hosts.Columns.Add("HostName")
        Hosts.Columns.Add("OperatingSystem")
        Hosts.Columns.Add("Tag")
        Hosts.Columns.Add("HostType")

        DiscoveryResults.Columns.Add("HostName")
        DiscoveryResults.Columns.Add("OperatingSystem")
        DiscoveryResults.Columns.Add("Tag")
        DiscoveryResults.Columns.Add("HostType")

        Dim discoveredOUs As New Data.DataTable
        discoveredOUs.Columns.Add("ADOU")
        discoveredOUs.Columns.Add("RecurseChildOUs")

        Dim discoveredHosts As New Data.DataTable
        discoveredHosts.Columns.Add("HostID")
        discoveredHosts.Columns.Add("HostName")
        discoveredHosts.Columns.Add("OperatingSystem")
        discoveredHosts.Columns.Add("Tag")
        discoveredHosts.Columns.Add("ADOU")
        discoveredHosts.Columns.Add("HostType")
        discoveredHosts.Columns.Add("DiscoveryJobID")

        Dim myHostResults As New Data.DataTable
        myHostResults.Columns.Add("HostName")
        myHostResults.Columns.Add("OperatingSystem")
        myHostResults.Columns.Add("Tag")
        myHostResults.Columns.Add("HostType")
        myHostResults.Columns.Add("Status")

        Dim StartTime As Integer = 0

        Try
            StartTime = Environment.TickCount ' work out how long this all takes

            ' The OU list comes from the table QueryDiscoveryJobs refreshed just before
            ' dispatching. A job with no OUs posts an empty host list together with its elapsed
            ' time.
            discoveredOUs = QueryDiscoveryOUs(DiscoveryJobID)

            ' Fetch all the computers
            For Each dr As Data.DataRow In discoveredOUs.Rows

                DiscoveryResults = DiscoverHosts(FQDN, dr("ADOU").ToString, dr("RecurseChildOUs").ToString, OperatingSystems, LastLogon, PrivilegedAccountUserName, PrivilegedAccountPassword, LDAP)

                ' Hosts has no primary key, so Merge appends rows rather than matching them. A
                ' computer reached through two listed OUs, for example a parent OU searched with
                ' recursion plus one of its children, appears twice.
                Hosts.Merge(DiscoveryResults)
            Next

            DiscoveryResults.Dispose()

            System.Threading.Thread.Sleep(1000) ' Sleep a little to avoid the situation where the discovery was so fast it could match the previous discovery date in database

            Dim ElapsedTime As String = ""
            Dim spanTime = TimeSpan.FromSeconds((Environment.TickCount - StartTime) / 1000)
            ElapsedTime = spanTime.Hours.ToString.PadLeft(2, "0") & ":" & spanTime.Minutes.ToString.PadLeft(2, "0") & ":" & spanTime.Seconds.ToString.PadLeft(2, "0")

            If APIAlive() Then
                AddLogging("Discovery", "API Alive and about to send back results.")

                Dim Url As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/hostdiscovery/" & GlobalSettings.SiteID
                ' Hosts holds the four columns declared above (HostName, OperatingSystem, Tag,
                ' HostType), since each merged DiscoveryResults table has the same layout.
                Dim encryptedPost As String = ToHexString(AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(Hosts)))
                Dim apiPost As New AgentPostResults
                apiPost.EncryptedData = encryptedPost
                apiPost.ElapsedTime = ElapsedTime
                apiPost.DiscoveryJobID = DiscoveryJobID

                Dim content As New System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(apiPost), System.Text.Encoding.UTF8, "application/json")
                Dim client As New System.Net.Http.HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                Dim response = client.PostAsync(Url, content).Result
                If Not response.StatusCode = Net.HttpStatusCode.OK Then
                    AddLogging("Discovery", "ProcessHostsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                    ReportErrorBackToAPI("ProcessHostsDiscoveryJob - Failed Postback = " & response.ReasonPhrase.ToString)
                End If

                GlobalSettings.DiscoveryInProgress = False
                myHostResults.Dispose()
                discoveredHosts.Dispose()
                Hosts.Dispose()
                client.Dispose()
            Else
                Dim SQLiteQuery As String = ""
                ' As in the other job kinds, setting the tracking ID makes QueryDiscoveryJobs skip
                ' the rest of its job list.
                DiscoveryJobTracking.DiscoveryJobID = DiscoveryJobID
                DiscoveryJobTracking.JobType = JobType
                DiscoveryJobTracking.ElapsedTime = ElapsedTime

                Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                    ' Emptied first, so the table holds only the tracked job's hosts.
                    SQLiteQuery = "DELETE FROM [HostDiscoveryResults]"
                    Using cmd As New SQLite.SQLiteCommand(SQLiteQuery, dbcon)
                        dbcon.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using

                For Each dr As Data.DataRow In Hosts.Rows '  Record details in local SQLite database ready to be returned to API when unlocked
                    Using dbcon As New SQLite.SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                        SQLiteQuery = "INSERT INTO [HostDiscoveryResults] (HostName, OperatingSystem, Tag, HostType, Status) "
                        SQLiteQuery = SQLiteQuery & "VALUES (?, ?, ?, ?, ?)"
                        Using cmd As New SQLite.SQLiteCommand(dbcon)
                            cmd.CommandText = SQLiteQuery
                            cmd.Parameters.AddWithValue("HostName", dr("HostName").ToString)
                            cmd.Parameters.AddWithValue("OperatingSystem", dr("OperatingSystem").ToString)
                            cmd.Parameters.AddWithValue("Tag", dr("Tag").ToString)
                            cmd.Parameters.AddWithValue("HostType", dr("HostType").ToString)
                            ' The Status value is taken only when Hosts has a Status column, which
                            ' the columns declared and merged here do not include; otherwise an
                            ' empty string is stored.
                            cmd.Parameters.AddWithValue("Status", If(Hosts.Columns.Contains("Status"), dr("Status").ToString, ""))

                            dbcon.Open()
                            cmd.ExecuteNonQuery()
                            dbcon.Close()
                        End Using
                    End Using
                Next

                myHostResults.Dispose()
                discoveredHosts.Dispose()
                Hosts.Dispose()
            End If
        Catch ex As Exception
            GlobalSettings.DiscoveryInProgress = False
            DiscoveryJobTracking.DiscoveryJobID = "0"
            LogHTTPException("ProcessHostsDiscoveryJob", ex, False)
        End Try

    End Sub

    ' ReSharper disable once FunctionComplexityOverflow
    Public Shared Function DiscoverHosts(FQDN As String, OU As String, RecurseChildOUs As String, OperatingSystems As String, LastLogonDate As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, LDAP As Boolean) As Data.DataTable
        ' Query Active Directory Here, for all the Computers with an operating system attribute listed

        Dim DiscoveryResults As New Data.DataTable

        ' Each row describes one computer that passes the filters: its DNS host name in lower
        ' case, the matched OS name, the parent OU used as its Tag, and the host type for that OS.
        DiscoveryResults.Columns.Add("HostName")
        DiscoveryResults.Columns.Add("OperatingSystem")
        DiscoveryResults.Columns.Add("Tag")
        DiscoveryResults.Columns.Add("HostType")

        ' This table of known operating systems is used both to normalise each computer's OS
        ' attribute and to find its host type.
        Dim validOS As Data.DataTable = QueryWindowsLinuxOperatingSystems()

        Dim hostName As String = ""
        Dim operatingSystem As String = ""
        Dim addHost As Boolean = False
        Dim validLastLogon As Boolean = True
        Dim path As String = ""
        Dim myHostType As String = ""

        Dim AuthenticationType As System.DirectoryServices.AuthenticationTypes = System.DirectoryServices.AuthenticationTypes.Secure
        ' LDAP.ToString is "False" when the flag is False, and that case switches to SSL by
        ' appending port 636, so "corp.local" becomes "corp.local:636". True keeps Secure
        ' authentication on the server's default port.
        If LDAP.ToString = "False" Then
            AuthenticationType = System.DirectoryServices.AuthenticationTypes.SecureSocketsLayer
            FQDN &= ":636"
        End If

        If Not OU = "" Then
            path = "LDAP://" & FQDN & "/" & OU
        Else
            path = "LDAP://" & FQDN
        End If

        Using rootEntry As New System.DirectoryServices.DirectoryEntry(path, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationType)
            Using rootSearcher As New System.DirectoryServices.DirectorySearcher(rootEntry)
                ' SizeLimit 0 sets no client-side cap. A PageSize of 1000 turns on paged
                ' searching, so domains holding more computers than one server page are still
                ' returned in full.
                rootSearcher.SizeLimit = 0
                rootSearcher.PageSize = 1000
                ' Only the text "False" limits the search to the OU's direct children; any other
                ' value, including an empty one, searches the whole subtree.
                If RecurseChildOUs = "False" Then
                    rootSearcher.SearchScope = System.DirectoryServices.SearchScope.OneLevel
                Else
                    rootSearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
                End If

                ' The filter selects computer objects that have an operatingSystem value and are
                ' not disabled. The bitwise-AND matching rule tests the account-disabled bit of
                ' userAccountControl.
                rootSearcher.Filter = "(&(objectClass=computer)(operatingSystem=*)(!(userAccountControl:1.2.840.113556.1.4.803:=2)))"

                Using rootResults As System.DirectoryServices.SearchResultCollection = rootSearcher.FindAll()
                    For Each result As Object In rootResults
                        ' Reset for every result, so a computer with no lastLogonTimestamp
                        ' attribute counts as valid.
                        validLastLogon = True

                        hostName = result.GetDirectoryEntry().Name.ToString
                        ' The directory entry's Name is the relative name, e.g. "CN=SRV01", so the
                        ' prefix is removed to give "SRV01".
                        If hostName.StartsWith("CN=") Then hostName = hostName.Remove(0, "CN=".Length)

                        'Process the host
                        Dim allProperties As System.DirectoryServices.ResultPropertyCollection = result.Properties

                        Dim propType As String
                        Dim dnshostName As String = ""

                        For Each propType In allProperties.PropertyNames
                            ' Only these four attributes affect the result. The inner loop walks
                            ' each value of a multi-valued property, although each of these
                            ' normally holds one.
                            If propType.ToString.ToLower = "lastlogontimestamp" Or propType.ToString.ToLower = "dnshostname" Or propType.ToString.ToLower = "name" Or propType.ToString.ToLower = "operatingsystem" Then

                                For Each objCollection As Object In allProperties(propType)
                                    If propType.ToString.ToLower = "operatingsystem" Then
                                        addHost = False

                                        ' ReturnOSMatch turns the raw attribute into a name from
                                        ' the known OS table. addHost is set again here for each
                                        ' computer, since the search filter guarantees every
                                        ' result has an operatingSystem value.
                                        operatingSystem = ReturnOSMatch(objCollection.ToString, validOS)

                                        ' The job's OS list is colon-separated and compared
                                        ' ignoring case. For example, "Windows Server 2016:Ubuntu"
                                        ' accepts a computer whose matched name is "ubuntu" or
                                        ' "Windows Server 2016".
                                        Dim OSSplit As String() = OperatingSystems.Split(":")
                                        For i = 0 To OSSplit.Count - 1
                                            If OSSplit(i).ToString.ToLower = operatingSystem.ToString.ToLower Then
                                                addHost = True
                                                myHostType = ReturnHostType(operatingSystem, validOS)
                                            End If
                                        Next
                                    End If

                                    ' The dnsHostName attribute is preferred. When it hasn't been
                                    ' seen yet, the "name" attribute supplies the CN-derived host
                                    ' name in lower case instead.
                                    If propType.ToString.ToLower = "dnshostname" Then
                                        If objCollection.ToString <> "" Then
                                            dnshostName = objCollection.ToString.ToLower
                                        End If
                                    ElseIf dnshostName = "" AndAlso propType.ToString.ToLower = "name" Then
                                        dnshostName = hostName.ToLower
                                    End If

                                    If propType.ToString.ToLower = "lastlogontimestamp" Then
                                        ' lastLogonTimestamp is a Windows file time, counting
                                        ' 100-nanosecond intervals since 1601. FromFileTime
                                        ' converts it to a local date, and the text round trip
                                        ' through CDate relies on the current culture's date
                                        ' format for both values.
                                        Dim lastLogon As String = Date.FromFileTime(CLng(objCollection)).ToString
                                        If Not LastLogonDate.ToString = "" Then
                                            ' A computer whose last logon is earlier than the
                                            ' job's date is excluded; an empty job date accepts
                                            ' every computer.
                                            If CDate(lastLogon) >= CDate(LastLogonDate) Then
                                                validLastLogon = True
                                            Else
                                                dnshostName = ""
                                                validLastLogon = False
                                            End If
                                        Else
                                            validLastLogon = True
                                        End If
                                    End If
                                Next
                            End If
                        Next


                        ' A computer is added only when its OS is in the job's list and its last
                        ' logon passed.
                        If addHost = True And validLastLogon = True Then
                            Dim parentOU As String = ""

                            ' ReturnOUFromPath derives the parent OU from the object's full path
                            ' and relative name, and that OU becomes the host's Tag.
                            parentOU = ReturnOUFromPath(result.GetDirectoryEntry().Path.ToString, result.GetDirectoryEntry().Name.ToString)

                            DiscoveryResults.Rows.Add(dnshostName, operatingSystem, parentOU, myHostType)

                        End If
                    Next
                End Using
            End Using

            ' AcceptChanges marks the added rows as Unchanged before the table is returned and
            ' merged into the caller's Hosts.
            DiscoveryResults.AcceptChanges()
        End Using

        validOS.Dispose()

        Return DiscoveryResults
    End Function
#End Region

End Class
End Namespace
