Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One test for each job of the agent, through the service's own code and the stand-ins. Jobs
''' that sit behind the licence check begin behind it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Drives each of the agent's jobs end to end. Each test builds an AgentSite and places the
    ''' answers the job needs in the server's data folder with Serve. It then raises the job's timer
    ''' handler with Fire or calls the job's method, and asserts on the rows the server recorded,
    ''' the local database, the logs and the shared GlobalSettings flags. Answers to AgentPoll
    ''' always carry SubscriptionActive "False", so the expired-subscription message is expected.
    ''' Busy flags such as PasswordResetInProgress are checked to be False again after a job.
    ''' </summary>
    <Fact>
    Public Sub Start_FillsTheLocalTablesLogsTheSubscriptionAnswerAndRetriesWhileTheServerIsDown()
        ' With FillTables False the database starts empty, so the rows counted below can only come
        ' from the service's own start-up.
        Using site As New AgentSite(FillTables:=False)
            ' Waits until the General log shows the first poll finished, or until 60 seconds pass.
            Dim log As String = site.RunService(site.ServiceSettings(), "Finished Agent Poll Process.")
            Assert.Contains("Passwordstate Agent Started", log)
            ' The server rewrites SubscriptionActive to "False" in every AgentPoll row, so this
            ' message is always logged.
            Assert.Contains("Your subscription for the 'Remote Site Locations' feature has expired", log)
            Assert.Equal(2, site.Query("SELECT * FROM Hosts").Rows.Count)
            Assert.Equal(1, site.Query("SELECT * FROM DiscoveryScripts").Rows.Count)
            ' The value is compared as the string "0": the first start stores no upgrade build.
            Assert.Equal("0", site.Query("SELECT AgentUpgradeBuildNo FROM SystemSettings").Rows(0)(0))

            site.StopServer()
            ' With the listener closed, this second run cannot reach the API, and it is waited on
            ' until it logs that its retry timer started.
            log = site.RunService(site.ServiceSettings(), "Starting retry timer.")
            Assert.Contains("It appears the API is not currently contactable. Starting retry timer.", log)
            ' Server now refers to a new listener on the same port, which is the one Dispose
            ' closes.
            site.StartServer()
        End Using
    End Sub

    <Fact>
    Public Sub AgentPoll_ReadsTheSettingsIsRefusedByTheSubscriptionAndMaintenanceModeAndRefreshesTables()
        Using site As New AgentSite()
            ' Reading the shipped answer back means only PollFrequency and InMaintenanceMode
            ' change; every other column keeps its shipped value.
            Dim poll As JArray = site.Served("remoteagent/AgentPoll")
            poll(0)("PollFrequency") = "7"
            poll(0)("InMaintenanceMode") = "True"
            site.Serve("remoteagent/AgentPoll", poll)

            site.Fire("AgentPollTimer_Elapsed")
            ' The poll copied the served PollFrequency over the "5" that the site set.
            Assert.Equal("7", GlobalSettings.AgentPollFrequency)
            ' The refused subscription turns OkayToProccess False, and InitialiseService polls
            ' only while it is True.
            Assert.False(GlobalSettings.OkayToProccess)
            Assert.Contains("Your subscription for the 'Remote Site Locations' feature has expired", site.Log("General"))
            Assert.Contains("The Passwordstate API is currently in Maintenance Mode", site.Log("General"))

            ' ForceAgentPollEveryMinute is True in the tests' own config.
            site.Fire("ForceAgentPollTimer_Elapsed")
            Assert.Contains("Finished Forced Agent Poll Process.", site.Log("General"))

            ' What the poll's RefreshTables asks for, past the licence check, right after a second
            ' start on the filled database.
            TableMaintenance.CheckTableData()
            ' The served hosts table now holds one host, HostID 9 named new01, so after the
            ' refresh the local Hosts table must hold only that row.
            site.Serve("remoteagent/hosts", {Row("HostType DatabaseServerType SQLInstanceName DatabasePortNumber RemoteConnectionType RemoteConnectionPortNumber Tag", "HostID", 9, "HostName", "new01", "OperatingSystem", "Ubuntu", "DiscoveryJobID", 0)})
            TableMaintenance.AgentPoll_RefreshTables()
            Assert.Equal("new01", site.Query("SELECT HostName FROM Hosts").Rows.Cast(Of DataRow).Single()(0))
            ' The refresh runs right after CheckTableData on the same database, and the log must
            ' not show SQLite's "database is locked" error.
            Assert.DoesNotContain("database is locked", site.Log("General"))
            ' The server records each tablerefreshcomplete GET with empty fields, so Single shows
            ' the refresh announced its end once.
            Assert.Single(site.Received("remoteagent/tablerefreshcomplete"))
            Assert.False(GlobalSettings.TableRefreshInProgress)
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeService_WritesTheServedFilesAndRecordsTheNewBuild()
        Using site As New AgentSite()
            ' The binary file is checked byte for byte and the config as UTF-8 text, so both the
            ' base64 decoding and each FileName are covered.
            site.Serve("remoteagent/upgradeservice", {New With {.FileName = "UpgradeService.exe", .FileData = Convert.ToBase64String({77, 90, 1, 2})},
                                                    New With {.FileName = "UpgradeService.exe.config", .FileData = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<configuration />"))}})
            UpgradeServiceMaintenance.PerformUpgradeServiceUpgrade()
            ' The new build is stored by this separate call, because PerformUpgradeServiceUpgrade
            ' writes only the files.
            Common.UpdateSystemSettings("8950")

            Assert.Equal(New Byte() {77, 90, 1, 2}, File.ReadAllBytes(Path.Combine(site.Folder, "UpgradeService", "UpgradeService.exe")))
            Assert.Equal("<configuration />", File.ReadAllText(Path.Combine(site.Folder, "UpgradeService", "UpgradeService.exe.config")))
            Assert.Equal("8950", site.Query("SELECT AgentUpgradeBuildNo FROM SystemSettings").Rows(0)(0))

            ' Without its answer file the server returns 404, so the next call takes the non-OK
            ' branch.
            File.Delete(Path.Combine(site.DataFolder, "remoteagent", "upgradeservice.json"))
            UpgradeServiceMaintenance.PerformUpgradeServiceUpgrade()
            Assert.Contains("API Call error for PerformUpgradeServiceUpgrade = NotFound", site.Log("General"))
            ' The same NotFound message reaches both the General log and the server's
            ' remoteagenterror recordings.
            Assert.Contains("API Call error for PerformUpgradeServiceUpgrade = NotFound", site.Received("remoteagenterror").Last()("Data").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PasswordResets_RunTheScriptThenItsDependencyAndPostTheOutcomes()
        Using site As New AgentSite()
            Dim passwordFile As String = Path.Combine(site.Folder, "svc_web.txt")
            ' The first task names the password file and carries Dependencies "1"; the
            ' dependencies answer gives one Windows Service dependency, TaskID 40, on
            ' web01.corp.test. The second task uses ScriptID 1.
            site.Serve("remoteagentresets/passwordresets", {
                ResetTask("GenericField1", passwordFile, "Dependencies", "1"),
                ResetTask("ResetTaskQueueID", 2, "PasswordID", 2, "ScriptID", 1)})
            site.Serve("remoteagentresets/dependencies", {Row("SQLInstanceName DatabasePortNumber RemoteConnectionPortNumber OperatingSystem ScriptName Script",
                "TaskID", 40, "DependencyType", "Windows Service", "DependencyName", "W3SVC", "HostID", "1", "PasswordID", "1", "ScriptID", "2", "HostName", "web01.corp.test", "Inbuilt", "False", "Template", "False")})

            site.Fire("PasswordResetTimer_Elapsed")

            ' The first task's script wrote the new password into the file named in GenericField1;
            ' Trim drops any trailing line break.
            Assert.Equal("N3w-Pass", File.ReadAllText(passwordFile).Trim())
            Dim results As DataTable = site.ReceivedRows("remoteagentresets/passwordresets")
            ' Three rows are posted in order: the task, its dependency (TaskID 40 with Dependency
            ' True), then the second task.
            Assert.Equal(3, results.Rows.Count)
            Assert.Equal("Success", results.Rows(0)("Outcome"))
            Assert.Equal("Reset Password in File", results.Rows(0)("ScriptName"))
            Assert.Equal({"Success", "40", "True"}, {results.Rows(1)("Outcome").ToString(), results.Rows(1)("TaskID").ToString(), results.Rows(1)("Dependency").ToString()})
            Assert.Equal("Failure", results.Rows(2)("Outcome"))
            ' The third row's failure text arrives in ScriptResults exactly as given.
            Assert.Equal("Failure: Windows hosts are not reachable from here.", results.Rows(2)("ScriptResults"))
            Assert.False(GlobalSettings.PasswordResetInProgress)
        End Using
    End Sub

    <Fact>
    Public Sub ActiveDirectoryReset_FindsTheAccountAndReportsWhySetPasswordFailed()
        Using site As New AgentSite()
            ' The task points at the directory server at DirectoryHost, with base dc=corp,dc=test
            ' and the admin credentials, and names the account jsmith.
            site.Serve("remoteagentresets/passwordresets", {ResetTask("ADAccount", True, "ScriptID", 0, "HostID", 0, "HostName", "", "UserName", "jsmith", "FQDN", AgentSite.DirectoryHost & "/dc=corp,dc=test",
                                                                      "PrivilegedAccountUserName", AgentSite.DirectoryAdmin, "PrivilegedAccountPassword", AgentSite.DirectoryPassword, "ScriptName", "Active Directory")})
            site.Fire("PasswordResetTimer_Elapsed")

            Dim result As DataRow = site.ReceivedRows("remoteagentresets/passwordresets").Rows(0)
            Assert.Equal("Failure", result("Outcome"))
            ' The account was found: only Mono's DirectoryEntry.Invoke is missing.
            Assert.Contains("not implemented", result("ScriptResults").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AccountHeartbeats_ValidateHostAndDirectoryAccountsByScript()
        Using site As New AgentSite()
            Dim passwordFile As String = Path.Combine(site.Folder, "secret.txt")
            File.WriteAllText(passwordFile, "Right-Pass")
            ' svc_a and svc_b use the same file and ScriptID 3, but only svc_a's password matches
            ' the file. The third account is a directory account with ScriptID 1.
            site.Serve("remoteagentheartbeat/accounts", {
                HeartbeatAccount("PasswordID", 1, "ScriptID", 3, "UserName", "svc_a", "Password", "Right-Pass", "GenericField1", passwordFile),
                HeartbeatAccount("PasswordID", 2, "ScriptID", 3, "UserName", "svc_b", "Password", "Wrong-Pass", "GenericField1", passwordFile),
                HeartbeatAccount("PasswordID", 3, "ScriptID", 1, "UserName", "jsmith", "Password", "x", "AccountType", "Active Directory", "ADDomainNetBIOS", "CORP", "FQDN", "corp.test")})

            site.Fire("AccountHeartbeatTimer_Elapsed")

            Dim results As DataTable = site.ReceivedRows("remoteagentheartbeat/accounts")
            ' Right-Pass validates and Wrong-Pass doesn't; the directory account fails with
            ' UnknownError True instead of a plain False.
            Assert.Equal({"True", "False", "False"}, results.Rows.Cast(Of DataRow).Select(Function(r) r("HeartbeatStatus").ToString()).ToArray())
            Assert.Equal({"False", "False", "True"}, results.Rows.Cast(Of DataRow).Select(Function(r) r("UnknownError").ToString()).ToArray())
            ' Both script accounts are posted with HostID "1" and the directory account with an
            ' empty HostID.
            Assert.Equal({"1", "1", ""}, results.Rows.Cast(Of DataRow).Select(Function(r) r("HostID").ToString()).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub HostHeartbeats_FallBackToTheConnectionPort()
        Using site As New AgentSite()
            Dim open As New TcpListener(IPAddress.Loopback, 0)
            open.Start()
            ' The second listener takes a free port and is stopped at once, so connections to that
            ' port are refused while the first stays open.
            Dim closed As New TcpListener(IPAddress.Loopback, 0)
            closed.Start()
            Dim closedPort As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
            closed.Stop()
            site.Serve("remoteagentheartbeat/hosts", {New With {.HostID = 1, .HostName = "localhost", .RemoteConnectionPortNumber = CType(open.LocalEndpoint, IPEndPoint).Port.ToString()},
                                                     New With {.HostID = 2, .HostName = "localhost", .RemoteConnectionPortNumber = closedPort.ToString()}})

            site.Fire("HostHeartbeatTimer_Elapsed")
            ' The open listener is stopped only after the handler has run, so host 1's port was
            ' accepting connections during the check.
            open.Stop()

            Dim results As DataTable = site.ReceivedRows("remoteagentheartbeat/hosts")
            ' The results follow the served order: "Success" for the open port and "Failure" for
            ' the refused one.
            Assert.Equal({"Success", "Failure"}, results.Rows.Cast(Of DataRow).Select(Function(r) r("Results").ToString()).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Friend Shared lets other classes in the test assembly reuse this job; OperatingSystems lists
    ''' two systems separated by a colon.
    ''' </summary>
    Friend Shared Function HostsJob() As Dictionary(Of String, Object)
        Return DiscoveryJob("JobType", "Hosts", "JobName", "Servers", "FQDN", AgentSite.DirectoryHost, "OperatingSystems", "Windows Server 2016:Ubuntu",
                            "PrivilegedAccountUserName", AgentSite.DirectoryAdmin, "PrivilegedAccountPassword", AgentSite.DirectoryPassword)
    End Function

    <Fact>
    Public Sub HostDiscovery_PostsTheEnabledComputersOfTheJobsOperatingSystemsWithTheirOU()
        Using site As New AgentSite()
            site.Serve("remoteagentdiscovery/discoveryjobs", {HostsJob()})
            site.Fire("DiscoveryTimer_Elapsed")

            Dim hosts As DataTable = site.ReceivedRows("remoteagentdiscovery/hostdiscovery")
            ' Each row is joined with "|" and sorted, so the order of posting doesn't matter; the
            ' columns are host name, operating system, OU and host type.
            Assert.Equal({"db01.corp.test|Ubuntu|ou=Servers,dc=corp,dc=test|Linux", "web01.corp.test|Windows Server 2016|ou=Servers,dc=corp,dc=test|Windows"},
                         hosts.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).OrderBy(Function(h) h).ToArray())
            ' The post carries DiscoveryJobID "1" next to its rows.
            Assert.Equal("1", site.Received("remoteagentdiscovery/hostdiscovery").Last()("DiscoveryJobID").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AccountDiscovery_PostsOneRowForEachAccountTheScriptFinds()
        Using site As New AgentSite()
            ' The script prints fixed JSON, and [RemoteConnectionPort] is filled in for each host
            ' before it runs, as the posted names port22 and port2222 show.
            site.Serve("remoteagent/discoveryscripts", {New With {.ScriptID = 1, .ScriptName = "Discover Linux and Mac Accounts", .Script = "'[{""UserName"":""root""},{""UserName"":""port[RemoteConnectionPort]""}]'"}})
            ' True loads the newly served script into the local table before the job runs.
            TableMaintenance.RefreshDiscoveryScriptsTable(True)
            Dim served As JArray = site.Served("remoteagent/hosts")
            ' Adds a second Ubuntu host on SSH port 2222 to the shipped hosts, giving the job two
            ' hosts to scan.
            served.Add(JObject.FromObject(New With {.HostID = 3, .HostName = "db02.corp.test", .HostType = "Linux", .OperatingSystem = "Ubuntu", .DatabaseServerType = "", .SQLInstanceName = "", .DatabasePortNumber = "", .RemoteConnectionType = "SSH", .RemoteConnectionPortNumber = "2222", .Tag = "", .DiscoveryJobID = 0}))
            site.Serve("remoteagent/hosts", served)
            site.Serve("remoteagentdiscovery/discoveryjobs", {DiscoveryJob("JobType", "Linux And Mac Accounts", "JobName", "Linux", "OperatingSystems", "Ubuntu", "PasswordList", "Linux")})

            site.Fire("DiscoveryTimer_Elapsed")

            Dim accounts As DataTable = site.ReceivedRows("remoteagentdiscovery/accountdiscovery")
            ' Two accounts are posted per host, hosts in order: port22 for the shipped host and
            ' port2222 for db02.
            Assert.Equal({"root", "port22", "root", "port2222"}, accounts.Rows.Cast(Of DataRow).Select(Function(r) r("UserName").ToString()).ToArray())
            ' The first row's title and ids come from the shipped host db01 (HostID 2) and
            ' AccountTypeID 3.
            Assert.Equal("root on db01", accounts.Rows(0)("NewTitle"))
            Assert.Equal("3", accounts.Rows(0)("AccountTypeID"))
            Assert.Equal("2", accounts.Rows(0)("HostID"))
        End Using
    End Sub

    <Fact>
    Public Sub DependencyDiscovery_PostsTheClassifiedAccountsOfEachHost()
        Using site As New AgentSite()
            ' "\\" is a JSON escape for one backslash, so the script reports the account
            ' CORP\svc_sql.
            site.Serve("remoteagent/discoveryscripts", {New With {.ScriptID = 2, .ScriptName = "Discover Windows Account Dependencies",
                .Script = "'[{""UserName"":""CORP\\svc_sql"",""DependencyType"":""Windows Service"",""DependencyName"":""MSSQLSERVER""}]'"}})
            TableMaintenance.RefreshDiscoveryScriptsTable(True)
            site.Serve("remoteagentdiscovery/discoveryjobs", {DiscoveryJob("JobType", "Dependencies", "JobName", "Windows", "OperatingSystems", "Windows Server 2016", "FQDN", "corp.test",
                                                                          "ADDomainNetBIOS", "CORP", "WindowsAccountTypeID", "2", "ADAccountTypeID", "1", "Title", "[UserName]")})

            site.Fire("DiscoveryTimer_Elapsed")

            Dim dependency As DataRow = site.ReceivedRows("remoteagentdiscovery/dependencydiscovery").Rows.Cast(Of DataRow).Single()
            ' The CORP\ prefix is dropped from UserName, and the account is classed "Active
            ' Directory" with the job's ADAccountTypeID 1.
            Assert.Equal({"1", "svc_sql", "Active Directory", "1", "1", "MSSQLSERVER"}, {dependency("HostID").ToString(), dependency("UserName").ToString(), dependency("AccountType").ToString(), dependency("AccountTypeID").ToString(), dependency("ValidationScriptID").ToString(), dependency("DependencyName").ToString()})
        End Using
    End Sub

    <Fact>
    Public Sub ActiveDirectoryAccountDiscovery_PostsTheAccountsTheScriptFinds()
        Using site As New AgentSite()
            ' The script answers only when [FQDN] was replaced with the job's corp.test, so a
            ' single posted row proves the substitution.
            site.Serve("remoteagent/discoveryscripts", {New With {.ScriptID = 3, .ScriptName = "Discover Active Directory Accounts", .Script = "if ('[FQDN]' -eq 'corp.test') { '[{""SamAccountName"":""jsmith""}]' }"}})
            TableMaintenance.RefreshDiscoveryScriptsTable(True)
            site.Serve("remoteagentdiscovery/discoveryjobs", {DiscoveryJob("JobType", "Active Directory Accounts", "JobName", "Domain", "FQDN", "corp.test", "ADDomainNetBIOS", "CORP", "Title", "[DomainNetBIOS]\[UserName]")})

            site.Fire("DiscoveryTimer_Elapsed")

            Dim account As DataRow = site.ReceivedRows("remoteagentdiscovery/adaccountdiscovery").Rows.Cast(Of DataRow).Single()
            ' The title template "[DomainNetBIOS]\[UserName]" becomes CORP\jsmith.
            Assert.Equal({"jsmith", "CORP\jsmith", "1"}, {account("UserName").ToString(), account("NewTitle").ToString(), account("AccountTypeID").ToString()})
        End Using
    End Sub

    <Fact>
    Public Sub DiscoveryRetry_StoresHostsWhileTheServerIsDownAndResendsThem()
        Using site As New AgentSite()
            site.StopServer()
            ' Run directly while the server is down, the results can't be posted and are kept in
            ' HostDiscoveryResults instead.
            Discovery.ProcessHostsDiscoveryJob("1", True, "RDP", "3389", "Servers", "", "Hosts", 0, AgentSite.DirectoryHost, "Windows Server 2016", "", AgentSite.DirectoryAdmin, AgentSite.DirectoryPassword, True)
            Assert.Equal("web01.corp.test", site.Query("SELECT HostName FROM HostDiscoveryResults").Rows.Cast(Of DataRow).Single()(0))

            ' A discovery poll that can't reach the server keeps the stored job. Its error report
            ' fails too and leaves the handler, as a timer would swallow it.
            Try
                site.Fire("DiscoveryTimer_Elapsed")
            Catch ex As Exception
            End Try
            ' Process_Timer_Elapsed sees the stored results and enables the retry timer, which is
            ' stopped at once so it can't fire on its own.
            site.Fire("Process_Timer_Elapsed")
            Assert.True(site.Agent.HostDiscoveryRetryTimer.Enabled)
            site.Agent.HostDiscoveryRetryTimer.Stop()

            site.StartServer()
            ' After the restart, the retry sends the stored row with job 1, empties the table and
            ' sets DiscoveryJobID back to "0".
            site.Fire("HostDiscoveryRetryTimer_Elapsed")
            Assert.Equal("web01.corp.test", site.ReceivedRows("remoteagentdiscovery/hostdiscovery").Rows.Cast(Of DataRow).Single()("HostName"))
            Assert.Equal("1", site.Received("remoteagentdiscovery/hostdiscovery").Last()("DiscoveryJobID").ToString())
            Assert.Equal(0, site.Query("SELECT * FROM HostDiscoveryResults").Rows.Count)
            Assert.Equal("0", DiscoveryJobTracking.DiscoveryJobID)
        End Using
    End Sub

    <Fact>
    Public Sub DailyTasks_DeleteOldLogsAndTheRecordingsTheServerLists()
        Using site As New AgentSite()
            Dim oldLog As String = Path.Combine(site.Folder, "logs", "General_20200101.log")
            File.WriteAllText(oldLog, "old")
            ' The write time is set 15 days back, while today's General log must remain
            ' afterwards.
            File.SetLastWriteTime(oldLog, Now.AddDays(-15))
            Directory.CreateDirectory(Path.Combine(site.Folder, "gateway", "recordings", "sub"))
            ' recdir names the recordings folder under gateway, and the server lists only
            ' sub/a.rec, so b.rec must survive.
            File.WriteAllText(Path.Combine(site.Folder, "gateway", "gateway.conf"), "port = 7273" & vbLf & "recdir = recordings\\" & vbLf)
            Dim recording As String = Path.Combine(site.Folder, "gateway", "recordings", "sub", "a.rec")
            Dim kept As String = Path.Combine(site.Folder, "gateway", "recordings", "sub", "b.rec")
            File.WriteAllText(recording, "")
            File.WriteAllText(kept, "")
            site.Serve("remoteagent/recordedsessions", {New With {.FileName = "sub/a.rec"}})
            ' GatewayURL is non-empty only in this test; the site sets it to "".
            GlobalSettings.GatewayURL = "https://gateway.corp.test"

            site.Agent.PerformDailyTasks()

            Assert.False(File.Exists(oldLog))
            Assert.False(File.Exists(recording))
            Assert.True(File.Exists(kept))
            Assert.True(File.Exists(Path.Combine(site.Folder, "logs", "General_" & Now.ToString("yyyyMMdd") & ".log")))
        End Using
    End Sub

    <Fact>
    Public Sub MaintenanceWindow_RefusesTasksInsideIt()
        Using site As New AgentSite()
            ' The window runs from the current hour to the next; Mod 24 wraps hour 23 to "00", and
            ' "D2" gives two digits like the site's "02".
            GlobalSettings.MaintenanceStart = Now.Hour.ToString("D2")
            GlobalSettings.MaintenanceFinish = ((Now.Hour + 1) Mod 24).ToString("D2")

            ' Process_Timer_Elapsed sets InMaintenanceWindow from those hours before the handlers
            ' below read it.
            site.Fire("Process_Timer_Elapsed")
            Assert.True(GlobalSettings.InMaintenanceWindow)

            site.Serve("remoteagentresets/passwordresets", {ResetTask("GenericField1", Path.Combine(site.Folder, "never.txt"))})
            site.Fire("PasswordResetTimer_Elapsed")
            site.Fire("DiscoveryTimer_Elapsed")
            Assert.Contains("Maintenance Window is currently in effect, preventing checking for any new Password Reset Tasks.", site.Log("PasswordResets"))
            Assert.Contains("Maintenance Window is currently in effect, preventing checking for any new Discovery Jobs.", site.Log("Discovery"))
            ' The served reset task is never fetched or run, so nothing is posted and never.txt is
            ' not written.
            Assert.Empty(site.Received("remoteagentresets/passwordresets"))
        End Using
    End Sub

    <Fact>
    Public Sub Errors_AreReportedToTheServer()
        Using site As New AgentSite()
            ' Without the hosts answer, the heartbeat query gets a 404 and reports it as an error.
            File.Delete(Path.Combine(site.DataFolder, "remoteagentheartbeat", "hosts.json"))
            site.Fire("HostHeartbeatTimer_Elapsed")

            Assert.Contains("API Call error for QueryHostHeartbeats = NotFound", site.Received("remoteagenterror").Single()("Data").ToString())
            Assert.False(GlobalSettings.HostHeartbeatInProgress)

            ' With no logs folder to write to, the error still reaches the server.
            Directory.Delete(Path.Combine(site.Folder, "logs"), True)
            site.Fire("HostHeartbeatTimer_Elapsed")
            ' A second error is posted even though the logs folder is gone.
            Assert.Equal(2, site.Received("remoteagenterror").Count)
        End Using
    End Sub

End Class
