Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports System.Reflection
Imports System.Text
Imports System.Data.SQLite
Imports System.ServiceProcess
Imports System.Configuration
Imports PasswordstateAgent.Passwordstate

''' <summary>
''' All work in this service runs in Elapsed handlers of System.Timers.Timer fields, which fire on
''' thread-pool threads and can overlap. The handlers coordinate only through GlobalSettings flags,
''' and no locks appear in this class.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class PasswordstateAgent
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Builds the designer-defined timers, all of which stay disabled until OnStart enables
    ''' Initialise_Timer.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns at once and leaves all setup to Initialise_Timer, which fires 5000 ms later, so
    ''' network checks and the first poll do not hold up the service start call.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            Initialise_Timer.Enabled = True
            Initialise_Timer.Start()

        Catch ex As Exception
            ' Only the timer start can fail here, and the failure goes to the Windows event log
            ' because file logging is first used only after InitialiseService sets AgentFolder.
            EventLog.WriteEntry("An error has occurred executing the call 'OnStart' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Nothing here stops the timers or waits for work that is running.
    ''' </summary>
    Protected Overrides Sub OnStop()

    End Sub

    ''' <summary>
    ''' Runs on the startup tick. InitialiseService stops the timer first, so this normally runs
    ''' once per service start.
    ''' </summary>
    Private Sub Initialise_Timer_Elapsed(ByVal sender As Object, ByVal e As EventArgs) Handles Initialise_Timer.Elapsed

        Try
            InitialiseService()

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'Initialise_Timer_Elapsed' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Runs startup in a fixed order: TLS and certificate policy, agent folder, config settings,
    ''' prerequisite checks, an initial poll, and then the task timers. If GetAppSettings fails, the
    ''' method exits with every timer stopped, so the service stays idle until it is restarted.
    ''' </summary>
    Sub InitialiseService()
        ' Stopped before anything else because the timer auto-resets every 5000 ms. Without this,
        ' a slow startup would start InitialiseService again on another thread.
        Initialise_Timer.Stop()
        Try
            ' Limits the whole process to TLS 1.2, and the callback accepts a server certificate
            ' only when SslPolicyErrors is None. Both settings apply to every HttpClient this
            ' process creates afterwards.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As SslPolicyErrors) policyErrors = SslPolicyErrors.None

            ' Strips the executable's file name from its full path, e.g.
            ' "C:\Agent\PasswordstateAgent.exe" becomes "C:\Agent", whichever separator the host
            ' uses. AgentFolder is set before the first log entry and before any path under it is
            ' built.
            GlobalSettings.AgentFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)

            Common.AddLogging("General", "Passwordstate Agent Started")

            ' Read in Application Settings from the .exe.config file
            If GetAppSettings() = False Then
                ' GetAppSettings has already logged the specific key that failed. This entry is a
                ' summary in the event log.
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - it appears either the SiteID, InTransitKey or URL keys could not be found in the PasswordstateAgent.exe.config file.", EventLogEntryType.Error)
                Exit Sub
            End If

            ' The check compares exact text, so this literal must match what
            ' Common.GetDotNetVersion returns, character for character.
            If Common.GetDotNetVersion() = "No 4.5 or later version detected" Then
                Common.AddLogging("General", ".NET 4.5 or Greater not Detected. Please install and restart the Passwordstate Agent Windows Service.")
                GlobalSettings.OkayToProccess = False
            End If

            ' Neither prerequisite check exits early. Each one only clears OkayToProccess, so
            ' every missing prerequisite is logged before the poll is skipped.
            If Common.Powershell3Exists() = False Then
                Common.AddLogging("General", "PowerShell 3.0 or greater is required. Please install and restart the Passwordstate Agent Windows Service.")
                GlobalSettings.OkayToProccess = False
            End If

            'Query API at least once before starting timers
            If GlobalSettings.OkayToProccess Then
                Common.AddLogging("General", "Started Agent Poll Process.")

                ' Table checks and system settings are read before the API is contacted, so they
                ' run even when the API turns out to be unreachable.
                TableMaintenance.CheckTableData()
                Common.QuerySystemSettings()

                ' APIAlive also sets OkayToProccess from its result, so a failed probe here keeps
                ' StartAllTimers below from running.
                If APIAlive() Then
                    ' PerformAgentPoll can clear OkayToProccess again (inactive subscription,
                    ' maintenance mode, build mismatch, a failed poll), which keeps the timers
                    ' below from starting; PollRetryTimer then polls again and starts them once a
                    ' poll allows processing.
                    PerformAgentPoll()
                    Common.AddLogging("General", "Finished Agent Poll Process.")
                    If GlobalSettings.OkayToProccess = False Then
                        PollRetryTimer.Enabled = True
                        PollRetryTimer.Start()
                    End If
                Else

                    ' PollRetryTimer keeps its designer interval of 300000 ms (5 minutes) unless
                    ' PerformAgentPoll has already switched it to 15 minutes.
                    Common.AddLogging("General", "It appears the API is not currently contactable. Starting retry timer.")
                    PollRetryTimer.Enabled = True
                    PollRetryTimer.Start()

                End If

            End If

            ' OkayToProccess is still True here only when the prerequisites passed and the first
            ' poll allowed processing. In every other case PollRetryTimer is responsible for
            ' starting the timers later.
            If GlobalSettings.OkayToProccess Then
                StartAllTimers()
            End If

        Catch ex As Exception
            ' An exception ends the rest of startup, including StartAllTimers, and is recorded
            ' only in the event log.
            EventLog.WriteEntry("An error has occurred executing the call 'InitialiseService' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Converts the poll frequency from minutes to milliseconds for each task timer; for example,
    ''' an AgentPollFrequency of "5" gives 5 * 60000 = 300000 ms. The five 10 s sleeps block the
    ''' caller for about 50 s and place each timer's first tick 10 s after the previous one. An
    ''' empty or non-numeric frequency makes CType throw.
    ''' </summary>
    Sub StartAllTimers()

        'We are setting a small time between starting each of the tasks below, to try and prevent tasks starting all at the same time.
        AgentPollTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
        AgentPollTimer.Enabled = True
        AgentPollTimer.Start()
        Thread.Sleep(10000)

        PasswordResetTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
        PasswordResetTimer.Enabled = True
        PasswordResetTimer.Start()
        Thread.Sleep(10000)

        DiscoveryTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
        DiscoveryTimer.Enabled = True
        DiscoveryTimer.Start()
        Thread.Sleep(10000)

        AccountHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
        AccountHeartbeatTimer.Enabled = True
        AccountHeartbeatTimer.Start()
        Thread.Sleep(10000)

        HostHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
        HostHeartbeatTimer.Enabled = True
        HostHeartbeatTimer.Start()
        Thread.Sleep(10000)

        ' These two timers keep their designer interval of 60000 ms and are started last, with no
        ' pause between them.
        ForceAgentPollTimer.Enabled = True
        ForceAgentPollTimer.Start()

        Process_Timer.Enabled = True
        Process_Timer.Start()

    End Sub

    ''' <summary>
    ''' Handles the scheduled poll. A tick is skipped while another poll has AgentPollInProgress
    ''' set. PerformAgentPoll sets and clears that flag itself, and the clear after the call repeats
    ''' it on the calling side.
    ''' </summary>
    Private Sub AgentPollTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles AgentPollTimer.Elapsed

        Try
            If GlobalSettings.AgentPollInProgress = False Then

                Common.AddLogging("General", "Started Agent Poll Process.")
                PerformAgentPoll()
                GlobalSettings.AgentPollInProgress = False

                If GlobalSettings.OkayToProccess = True Then

                    If GlobalSettings.InMaintenanceWindow = False Then
                        ' Intervals are rebuilt only when no discovery, reset or heartbeat run is
                        ' active. If work is in progress, a changed frequency waits for a later
                        ' poll tick.
                        If GlobalSettings.DiscoveryInProgress = False And GlobalSettings.PasswordResetInProgress = False And GlobalSettings.AccountHeartbeatInProgress = False And GlobalSettings.HostHeartbeatInProgress = False Then

                            'Timers have been changed by the agent poll since it started, therefore we will recreate our intervals to minimise any overlaps
                            If AgentPollTimer.Interval <> (CType(GlobalSettings.AgentPollFrequency, Double) * 60000) Then

                                ' AgentPollTimer's old interval serves as the marker; for example,
                                ' 300000 ms before and a new frequency of "10" (600000 ms) means
                                ' every task timer is restarted. Stop then Start resets each
                                ' countdown, and the 15 s sleeps stagger them again.
                                ' AgentPollTimer is reset last, so the comparison above holds
                                ' until all the others have been updated.
                                PasswordResetTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                PasswordResetTimer.Stop()
                                PasswordResetTimer.Start()
                                Thread.Sleep(15000)

                                DiscoveryTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                DiscoveryTimer.Stop()
                                DiscoveryTimer.Start()
                                Thread.Sleep(15000)

                                AccountHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                AccountHeartbeatTimer.Stop()
                                AccountHeartbeatTimer.Start()
                                Thread.Sleep(15000)

                                HostHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                HostHeartbeatTimer.Stop()
                                HostHeartbeatTimer.Start()
                                Thread.Sleep(15000)

                                AgentPollTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                AgentPollTimer.Stop()
                                AgentPollTimer.Start()

                            End If

                        End If
                    End If
                End If

                Common.AddLogging("General", "Finished Agent Poll Process.")
            Else
                Common.AddLogging("General", "An Agent Poll is currently in progress, preventing the next scheduled poll from occurring.")
            End If

        Catch ex As Exception
            Common.LogHTTPException("AgentPollTimer_Elapsed", ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs every 60000 ms but does nothing unless the config key ForceAgentPollEveryMinute reads
    ''' "true" in any letter case. RefreshSection re-reads appSettings from disk, so an edit to the
    ''' .config file takes effect on the next tick without a restart. If the key is missing,
    ''' AppSettings returns Nothing and ToString throws, and the catch logs that on every tick.
    ''' </summary>
    Private Sub ForceAgentPollTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles ForceAgentPollTimer.Elapsed

        Try
            ' Get latest value from .config file
            ConfigurationManager.RefreshSection("appSettings")

            If ConfigurationManager.AppSettings("ForceAgentPollEveryMinute").ToString().ToLower() = "true" Then

                If GlobalSettings.AgentPollInProgress = False Then

                    Common.AddLogging("General", "Started Forced Agent Poll Process.")
                    PerformAgentPoll()
                    GlobalSettings.AgentPollInProgress = False

                    If GlobalSettings.OkayToProccess = True Then

                        If GlobalSettings.InMaintenanceWindow = False Then
                            If GlobalSettings.DiscoveryInProgress = False And GlobalSettings.PasswordResetInProgress = False And GlobalSettings.AccountHeartbeatInProgress = False And GlobalSettings.HostHeartbeatInProgress = False Then

                                'Timers have been changed by the agent poll since it started, therefore we will recreate our intervals to minimise any overlaps
                                If AgentPollTimer.Interval <> (CType(GlobalSettings.AgentPollFrequency, Double) * 60000) Then

                                    ' Staggers the timers the same way as the scheduled poll, but
                                    ' with 10 s gaps and a different timer order. AgentPollTimer
                                    ' is still updated last, so the interval comparison stays
                                    ' valid while the others change.
                                    AccountHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                    AccountHeartbeatTimer.Stop()
                                    AccountHeartbeatTimer.Start()
                                    Thread.Sleep(10000)

                                    DiscoveryTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                    DiscoveryTimer.Stop()
                                    DiscoveryTimer.Start()
                                    Thread.Sleep(10000)

                                    HostHeartbeatTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                    HostHeartbeatTimer.Stop()
                                    HostHeartbeatTimer.Start()
                                    Thread.Sleep(10000)

                                    PasswordResetTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                    PasswordResetTimer.Stop()
                                    PasswordResetTimer.Start()
                                    Thread.Sleep(10000)

                                    AgentPollTimer.Interval = (CType(GlobalSettings.AgentPollFrequency, Double) * 60000)
                                    AgentPollTimer.Stop()
                                    AgentPollTimer.Start()

                                End If

                            End If
                        End If

                    End If

                    Common.AddLogging("General", "Finished Forced Agent Poll Process.")
                Else
                    Common.AddLogging("General", "A Forced Agent Poll is currently in progress, preventing the next forced poll from occurring.")
                End If

            End If

        Catch ex As Exception
            Common.LogHTTPException("ForceAgentPollTimer_Elapsed", ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs every 60000 ms and acts on wall-clock time: it runs the daily tasks, updates the
    ''' maintenance-window flag, refreshes all tables, and restarts retry timers for discovery or
    ''' reset jobs that are still marked active.
    ''' </summary>
    Private Sub Process_Timer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles Process_Timer.Elapsed

        Try
            ' Captured once so every hour and minute check below sees the same instant. The
            ' maintenance-window check uses a fresh Now.
            Dim CurrentDate As DateTime = Now

            ' Run daily tasks at maintenance window time
            If (DatePart("h", CurrentDate).ToString("D2") = "00" Or DatePart("h", CurrentDate).ToString("D2") = "06" Or DatePart("h", CurrentDate).ToString("D2") = "12" Or DatePart("h", CurrentDate).ToString("D2") = "18") _
            And DatePart("n", CurrentDate).ToString("D2") = "00" Then
                ' Matches ticks that fall in minute 00 of hours 00, 06, 12 and 18. With one tick a
                ' minute this runs about four times a day; for example, a tick at 12:00:40 yields
                ' "12" and "00" and qualifies.
                PerformDailyTasks()

            End If

            'Check to see if we are in a maintenance window
            GlobalSettings.InMaintenanceWindow = Common.CheckTimeRange(Now, GlobalSettings.MaintenanceStart, GlobalSettings.MaintenanceFinish)

            ' MaintenanceStart has to be a two-digit hour string to match; for example, "02"
            ' matches a tick at 02:00, but "2" or "02:00" never equals the D2-formatted hour.
            If DatePart("h", CurrentDate).ToString("D2") = GlobalSettings.MaintenanceStart And DatePart("n", CurrentDate).ToString("D2") = "00" Then
                ' Refresh all tables at the start of the maintenance window
                GlobalSettings.TableRefreshInProgress = True
                TableMaintenance.RefreshHostsTable(True)
                TableMaintenance.RefreshScriptsTable(True)
                TableMaintenance.RefreshValidationScriptsTable(True)
                TableMaintenance.RefreshDiscoveryScriptsTable(True)
                TableMaintenance.RefreshAccountTypesTable(True)
                TableMaintenance.RefreshHostTypesTable(True)
                TableMaintenance.RefreshOperatingSystemsTable(True)
                TableMaintenance.RefreshDiscoveryOUsTable(True)
                TableMaintenance.RefreshScriptCommandsTable(True)
                TableMaintenance.RefreshScriptConditionsTable(True)

                ' The local database is shrunk only after every table has been refreshed.
                TableMaintenance.ShrinkDatabase()
                GlobalSettings.TableRefreshInProgress = False

            End If

            'This should only really kick in if the API is down when the initial DiscoveryJob is attempted, when the Agent first started.
            If HostDiscoveryRetryTimer.Enabled = False And DiscoveryJobTracking.DiscoveryJobID <> "0" And DiscoveryJobTracking.JobType = "Hosts" Then
                ' A DiscoveryJobID of "0" means no job is pending. The Enabled test keeps a retry
                ' timer that is already running from being restarted every minute.
                Common.AddLogging("Discovery", "Starting HostDiscoveryRetryTimer as the API does not appear to be available.")
                HostDiscoveryRetryTimer.Enabled = True
                HostDiscoveryRetryTimer.Start()
            End If

            'This should only really kick in if the API is down when the initial DiscoveryJob is attempted, when the Agent first started.
            If DependencyDiscoveryRetryTimer.Enabled = False And DiscoveryJobTracking.DiscoveryJobID <> "0" And DiscoveryJobTracking.JobType = "Dependencies" Then
                Common.AddLogging("Discovery", "Starting DependencyDiscoveryRetryTimer as the API does not appear to be available.")
                DependencyDiscoveryRetryTimer.Enabled = True
                DependencyDiscoveryRetryTimer.Start()
            End If

            'This should only really kick in if the API is down when the initial DiscoveryJob is attempted, when the Agent first started.
            If AccountDiscoveryRetryTimer.Enabled = False And DiscoveryJobTracking.DiscoveryJobID <> "0" And DiscoveryJobTracking.JobType <> "Hosts" And DiscoveryJobTracking.JobType <> "Dependencies" Then
                ' Any pending job whose JobType is neither "Hosts" nor "Dependencies" is handled
                ' as an account discovery job.
                Common.AddLogging("Discovery", "Starting AccountDiscoveryRetryTimer as the API does not appear to be available.")
                AccountDiscoveryRetryTimer.Enabled = True
                AccountDiscoveryRetryTimer.Start()
            End If

            'This should only really kick in if the API is down when the initial ResetsJob is attempted, when the Agent first started.
            If ResetsRetryTimer.Enabled = False And ResetsTracking.ResetsInProgress = "True" Then
                ' ResetsInProgress holds the text "True" or "False" rather than a Boolean, so the
                ' test compares strings.
                Common.AddLogging("PasswordResets", "Starting ResetsRetryTimer as the API does not appear to be available.")
                ResetsRetryTimer.Enabled = True
                ResetsRetryTimer.Start()
            End If


        Catch ex As Exception
            ' Errors here are written only to the agent log, not to the event log or the API, and
            ' the timer keeps ticking.
            Common.AddLogging("General", "An error has occurred executing the call 'Process_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Log cleanup runs every time. Session recording cleanup also needs a non-empty GatewayURL and
    ''' runs only outside the maintenance window.
    ''' </summary>
    Sub PerformDailyTasks()

        Try
            DeleteOldLogFiles()

            If GlobalSettings.InMaintenanceWindow = False AndAlso Not GlobalSettings.GatewayURL = "" Then
                DeleteSessionRecordingFiles()
            End If


        Catch ex As Exception
            Common.LogHTTPException("PerformDailyTasks", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Asks the API for this site's recorded session files, decrypts the response into a DataTable,
    ''' and deletes each named file under the gateway recordings folder. Files that no longer exist
    ''' are skipped. A missing gateway.conf makes QueryGatewayRecordingFolder throw, and the catch
    ''' logs the exception.
    ''' </summary>
    Sub DeleteSessionRecordingFiles()

        Try
            Dim APIFunction = GlobalSettings.PasswordstateURL & "/remoteagent/recordedsessions/" & GlobalSettings.SiteID

            Dim httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim message = httpClient.GetAsync(APIFunction).Result

            If message.StatusCode = HttpStatusCode.OK Then

                ' The response body is a hex string: ToHexBytes turns it into bytes, AES_Decrypt
                ' turns those into JSON, and Json.NET reads the JSON as a DataTable. The agent
                ' poll decodes its response the same way.
                Dim DecryptedResults = Crypto.AES_Decrypt(Crypto.ToHexBytes(message.Content.ReadAsStringAsync.Result))
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DecryptedResults)

                Dim RecordedFilePath As String = ""
                Dim GatewayRecordingsFolder As String = QueryGatewayRecordingFolder()
                Dim AgentFolder As String = GlobalSettings.AgentFolder

                ' An empty folder value, such as from a gateway.conf with no recdir line, skips
                ' every deletion.
                If Not GatewayRecordingsFolder = "" Then

                    If dt.Rows.Count > 0 Then

                        For Each dr As DataRow In dt.Rows

                            Dim FileName As String = dr("FileName").ToString()

                            ' If Gateway Recording Location is actually a fully qualified path on the remote site, 
                            If GatewayRecordingsFolder.Contains(":\") Then
                                ' A value containing ":\" is used as an absolute path, such as
                                ' c:\recordings\. Any other value is taken as relative to the
                                ' gateway folder under the agent folder.
                                RecordedFilePath = GatewayRecordingsFolder
                            Else
                                RecordedFilePath = AgentFolder + "\gateway\" + GatewayRecordingsFolder
                            End If

                            ' Delete all recorded session files
                            Dim fileToDelete As String = RecordedFilePath + FileName.ToString().Replace("/", "\")

                            ' The file name is appended with no separator added, after its forward
                            ' slashes become backslashes, so the folder value or the name has to
                            ' supply the separator; for example, c:\recordings\ plus site1/a.rec
                            ' gives c:\recordings\site1\a.rec.
                            If System.IO.File.Exists(fileToDelete) Then
                                System.IO.File.Delete(fileToDelete)
                            End If

                        Next

                    End If

                End If

                ' An exception before these disposals skips them.
                message.Dispose()
                httpClient.Dispose()
                dt.Dispose()

            Else
                Common.AddLogging("General", "API Call error for DeleteSessionRecordingFiles = " & message.StatusCode.ToString() & ", " & message.ReasonPhrase.ToString())
                Common.ReportErrorBackToAPI("API Call error for DeleteSessionRecordingFiles = " & message.StatusCode.ToString() & ", " & message.ReasonPhrase.ToString())
                message.Dispose()
                httpClient.Dispose()
            End If

        Catch ex As Exception
            Common.LogHTTPException("DeleteSessionRecordingFiles", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads gateway.conf line by line in lower case, looking for "recdir =". It returns the text
    ''' after that marker with doubled backslashes collapsed and spaces trimmed; for example, a line
    ''' with C:\\Rec\\ after the marker yields c:\rec\. The last matching line wins, and no match
    ''' returns an empty string. Because the line is lowercased first, the returned path is
    ''' lowercase and the marker must have exactly that spacing.
    ''' </summary>
    Function QueryGatewayRecordingFolder() As String

        Dim GatewayRecordingsFolder As String = ""

        Dim gatewayConfigFile As String
        gatewayConfigFile = GlobalSettings.AgentFolder + "\gateway\gateway.conf"

        Dim oReader As New StreamReader(gatewayConfigFile)

        While oReader.Peek() >= 0
            Dim GatewayConfigLine As String = oReader.ReadLine().ToString().ToLower()
            If GatewayConfigLine.Contains("recdir =") Then
                GatewayRecordingsFolder = GatewayConfigLine.Replace("\\", "\")
                GatewayRecordingsFolder = GatewayRecordingsFolder.Replace("recdir =", "").Trim()
            End If
        End While

        oReader.Close()

        Return GatewayRecordingsFolder

    End Function

    ''' <summary>
    ''' Walks the tree depth-first and deletes folders left with no files and no subfolders,
    ''' children before parents, so a chain of nested empty folders is removed in one call. A folder
    ''' whose lowercased full path contains ".disposable" or "temp" is skipped along with everything
    ''' under it. Because the full path is tested, a start location containing "temp" skips all of
    ''' its subfolders.
    ''' </summary>
    Public Sub DeleteEmptyFolders(ByVal startLocation As String)

        For Each folder As Object In Directory.GetDirectories(startLocation)

            If folder.ToString().ToLower().Contains(".disposable") Or folder.ToString().ToLower().Contains("temp") Then
                ' Don't attempt to delete these folders
            Else
                DeleteEmptyFolders(folder)
                If Directory.GetFiles(folder).Length = 0 AndAlso
                   Directory.GetDirectories(folder).Length = 0 Then
                    Directory.Delete(folder, False)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Deletes files in the logs folder whose last write is more than 14 days before now; for
    ''' example, a file last written 15 days ago is removed and one written 13 days ago is kept. If
    ''' the logs folder is missing, GetFiles throws and the catch logs it.
    ''' </summary>
    Sub DeleteOldLogFiles()

        Try

            ' Delete Log Files
            For Each LogFile As String In Directory.GetFiles(GlobalSettings.AgentFolder + "\logs\")
                Dim LogFileInfo As FileInfo = New FileInfo(LogFile)

                If LogFileInfo.LastWriteTime < (DateTime.Now.AddDays(-14)) Then
                    LogFileInfo.Delete()
                End If
            Next


        Catch ex As Exception
            Common.LogHTTPException("DeleteOldLogFiles", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads SiteID, InTransitKey, URL and FIPSMode from appSettings into GlobalSettings, then
    ''' derives EncryptionKey, APIChecksum and the host name. An empty value is logged and sets the
    ''' result to False, but reading continues. A missing key makes AppSettings return Nothing, so
    ''' ToString throws and the catch picks the message. Returns True only when every key was
    ''' present and non-empty and nothing threw.
    ''' </summary>
    Function GetAppSettings() As Boolean

        Dim AppSettingsOkay = True

        Try

            ' Read in values from application config file for security reasons
            GlobalSettings.SiteID = ConfigurationManager.AppSettings("SiteID").ToString()
            If GlobalSettings.SiteID = "" Then
                AppSettingsOkay = False
                Common.AddLogging("General", "SiteID value was not found in PasswordstateAgent.exe.config file.")
                EventLog.WriteEntry("SiteID value was not found in PasswordstateAgent.exe.config file.", EventLogEntryType.Error)
            End If

            GlobalSettings.InTransitKey = ConfigurationManager.AppSettings("InTransitKey").ToString()
            If GlobalSettings.InTransitKey = "" Then
                AppSettingsOkay = False
                Common.AddLogging("General", "InTransitKey value was not found in PasswordstateAgent.exe.config file.")
                EventLog.WriteEntry("InTransitKey value was not found in PasswordstateAgent.exe.config file.", EventLogEntryType.Error)
            End If

            ' If the user specified 'Web Server SSL URL' in the Passwordstate Administrator page, they may have also chosen to 
            ' only use SSL connections, therefore we need to be able to support SSL connections from the Agent. You can also 
            ' manually add the following key to the configuration file to ensure you use SSL connections only.
            ' Just remember your 'Web Server SSL URL' that you specfied in the Passwordstate Administrator page must match the SSL certificate of 
            ' your website.
            '
            '    <add key="URL" value="https://yourserver/passwordstate" />
            '

            Dim URL As String = ConfigurationManager.AppSettings("URL").ToString()
            If URL = "" Then
                AppSettingsOkay = False
                Common.AddLogging("General", "URL value was not found in PasswordstateAgent.exe.config file.")
                EventLog.WriteEntry("URL value was not found in PasswordstateAgent.exe.config file.", EventLogEntryType.Error)

            Else

                If Not URL.ToLower().Contains("agentapi.hosting.example") Then
                    URL = URL.TrimEnd("/"c) + "/api"
                Else
                    URL = URL.TrimEnd("/"c)
                End If

                GlobalSettings.PasswordstateURL = URL
            End If

            ' Read in values from application config file for security reasons
            GlobalSettings.FIPSMode = ConfigurationManager.AppSettings("FIPSMode").ToString()
            If GlobalSettings.FIPSMode = "" Then
                AppSettingsOkay = False
                Common.AddLogging("General", "FIPSMode value was not found in PasswordstateAgent.exe.config file.")
                EventLog.WriteEntry("FIPSMode value was not found in PasswordstateAgent.exe.config file.", EventLogEntryType.Error)
            End If

            ' EncryptionKey is set from the hex text of InTransitKey before APIChecksum is
            ' computed as the hex form of SiteID passed through Crypto.AES_Encrypt. Every API call
            ' in this class sends that checksum as a header.
            GlobalSettings.EncryptionKey = Crypto.ToHexBytes(GlobalSettings.InTransitKey)
            GlobalSettings.APIChecksum = Crypto.ToHexString(Crypto.AES_Encrypt(GlobalSettings.SiteID))
            GlobalSettings.ActualHostName = System.Net.Dns.GetHostName().ToString()

        Catch ex As Exception

            AppSettingsOkay = False

            ' Both special cases are detected from exception message text: "FIPS" for the
            ' encryption case and the English null-reference message for a missing key. A message
            ' in another language falls through to the generic branch.
            If ex.Message.ToString().Contains("FIPS") Then
                Common.AddLogging("General", "It appears the Operating System Is configured For FIPS Encryption support, but the FIPSMode setting in PasswordstateAgent.exe.config Is Not set to True.")
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - It appears the Operating System is configured for FIPS Encryption support, but the FIPSMode setting in PasswordstateAgent.exe.config is not set to True.", EventLogEntryType.Error)

            ElseIf ex.Message.ToString().Contains("Object reference not set to an instance of an object") Then
                Common.AddLogging("General", "An error has occurred executing the call 'GetAppSettings' - it appears either the SiteID, InTransitKey or URL keys could not be found in the PasswordstateAgent.exe.config file.")
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - it appears either the SiteID, InTransitKey or URL keys could not be found in the PasswordstateAgent.exe.config file.", EventLogEntryType.Error)

            Else
                Common.AddLogging("General", "An error has occurred executing the call 'GetAppSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
                EventLog.WriteEntry("An error has occurred executing the call 'GetAppSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End If


        End Try

        Return AppSettingsOkay

    End Function

    ''' <summary>
    ''' Fetches this site's settings from the API, applies them to GlobalSettings, and decides
    ''' whether the agent may process work. OkayToProccess starts True, and an inactive
    ''' subscription, maintenance mode or a build mismatch clears it. A change in the
    ''' upgrade-service build runs that upgrade and skips the build check on this poll.
    ''' AgentPollInProgress is set for the duration of the call.
    ''' </summary>
    Sub PerformAgentPoll()

        Try

            ' Reset at the start, so a poll that succeeds after an earlier failure turns
            ' processing back on.
            GlobalSettings.AgentPollInProgress = True
            GlobalSettings.OkayToProccess = True

            Dim APIFunction = GlobalSettings.PasswordstateURL & "/remoteagent/AgentPoll/" & GlobalSettings.SiteID

            Dim httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            ' The poll sends the agent build number and host name along with the checksum.
            ' APIAlive sends the checksum and build number, and the other calls send only the
            ' checksum.
            httpClient.DefaultRequestHeaders.Add("AgentBuildNo", GlobalSettings.BuildNo)
            httpClient.DefaultRequestHeaders.Add("InstalledOn", GlobalSettings.ActualHostName)

            Dim message = httpClient.GetAsync(APIFunction).Result

            If message.StatusCode = HttpStatusCode.OK Then

                Dim DecryptedResults = Crypto.AES_Decrypt(Crypto.ToHexBytes(message.Content.ReadAsStringAsync.Result))
                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DecryptedResults)

                If dt.Rows.Count > 0 Then

                    ' Each row overwrites the same settings, so with several rows the last one
                    ' wins. An empty table leaves the settings unchanged and OkayToProccess True.
                    For Each dr As DataRow In dt.Rows

                        ' PollFrequency arrives as text in minutes and is later multiplied by
                        ' 60000 for timer intervals. Once a poll returns a row it is no longer
                        ' empty, which PollRetryTimer_Elapsed uses to tell whether any poll has
                        ' succeeded.
                        GlobalSettings.AgentPollFrequency = dr("PollFrequency").ToString()
                        GlobalSettings.MaintenanceStart = dr("MaintenanceStart").ToString()
                        GlobalSettings.MaintenanceFinish = dr("MaintenanceFinish").ToString()
                        GlobalSettings.OpenTimeout = dr("OpenTimeout").ToString()
                        GlobalSettings.OperationTimeout = dr("OperationTimeout").ToString()
                        GlobalSettings.ODPNETFolder = dr("ODPNETFolder").ToString()
                        GlobalSettings.HBPingRequests = dr("HBPingRequests").ToString()
                        GlobalSettings.PingPacketSize = dr("PingPacketSize").ToString()
                        GlobalSettings.HBPingTimeout = dr("HBPingTimeout").ToString()
                        GlobalSettings.HBOpenPortTimeout = dr("HBOpenPortTimeout").ToString()
                        GlobalSettings.GatewayURL = dr("GatewayURL").ToString()

                        ' Row values are compared with text through late binding on the DataRow
                        ' items.
                        If dr("SubscriptionActive") = "False" Then
                            Common.AddLogging("General", "Your subscription for the 'Remote Site Locations' feature has expired, or there is a technical issue with your license key, preventing any processing by the Agent.")
                            GlobalSettings.OkayToProccess = False
                        End If

                        If dr("InMaintenanceMode") = "True" Then
                            Common.AddLogging("General", "The Passwordstate API is currently in Maintenance Mode, preventing any processing by the Agent.")
                            GlobalSettings.OkayToProccess = False
                        End If

                        If GlobalSettings.OkayToProccess Then

                            ' If the Upgrade Service Application hasn't yet changed the executeable file to the new version, check for a Service upgrade
                            If dr("AgentUpgradeBuildNo") <> GlobalSettings.AgentUpgradeBuildNo Then

                                ' When the upgrade-service build differs, the upgrade service is
                                ' updated and the new number is stored. The main build check then
                                ' waits for a later poll, when the upgrade builds match.
                                UpgradeServiceMaintenance.PerformUpgradeServiceUpgrade()
                                Common.UpdateSystemSettings(dr("AgentUpgradeBuildNo").ToString())

                            Else
                                ' Else if the main Agent/Windows Service hasn't yet been upgraded, wait for the upgrade to occurr
                                If dr("BuildNo") <> GlobalSettings.APIBuildNo Then

                                    ' A build mismatch blocks processing, flags the upgrade, and
                                    ' sets PollRetryTimer to 15 * (60 * 1000) = 900000 ms. Stop
                                    ' before Start restarts the countdown with the new interval.
                                    Common.AddLogging("General", "There is a Build No mistmatch between the Agent and Passwordstate API, preventing any processing by the Agent. Agent Build No is '" + GlobalSettings.APIBuildNo.ToString() + "' and API Build No is '" + dr("BuildNo").ToString() + "'.")
                                    GlobalSettings.OkayToProccess = False
                                    Common.AddLogging("General", "Telling the Agent Upgrade Service an upgrade is required - upgrade should initiate within 5 minutes. Check most recent 'AgentUpdate' log file for upgrade status.")
                                    Common.SetUpgradeRequired()

                                    ' Start polling very 15 minutes until an agent upgrade has been done
                                    PollRetryTimer.Interval = 15 * (60 * 1000)
                                    PollRetryTimer.Stop()
                                    PollRetryTimer.Enabled = True
                                    PollRetryTimer.Start()

                                End If
                            End If
                        End If


                        If GlobalSettings.OkayToProccess = True Then

                            ' A table refresh requested by the API runs only when processing is
                            ' allowed.
                            If dr("RefreshTables").ToString() = "True" Then
                                Common.AddLogging("General", "Starting to refresh all tables.")
                                TableMaintenance.AgentPoll_RefreshTables()
                                Common.AddLogging("General", "Finished refreshing all tables.")

                            End If

                        End If

                        'Check to see if we are in a maintenance window
                        GlobalSettings.InMaintenanceWindow = Common.CheckTimeRange(Now, GlobalSettings.MaintenanceStart, GlobalSettings.MaintenanceFinish)

                    Next

                End If

                message.Dispose()
                httpClient.Dispose()
                dt.Dispose()
                GlobalSettings.AgentPollInProgress = False

            Else

                ' A non-OK status clears both flags. NotFound is logged as a URL problem without
                ' reporting back, while any other status is also sent through
                ' ReportErrorBackToAPI.
                GlobalSettings.AgentPollInProgress = False
                GlobalSettings.OkayToProccess = False

                If message.StatusCode.ToString().ToLower().Contains("notfound") Then
                    Common.AddLogging("General", "API Call error for PerformAgentPoll. It appears there is an issue with the URL specified in the 'PasswordstateAgent.exe.config' file.")
                Else
                    Common.AddLogging("General", "API Call error for PerformAgentPoll = " & message.StatusCode.ToString() & ", " & message.ReasonPhrase.ToString())
                    Common.ReportErrorBackToAPI("API Call error for PerformAgentPoll = " & message.StatusCode.ToString() & ", " & message.ReasonPhrase.ToString())
                End If
                message.Dispose()
                httpClient.Dispose()

            End If

        Catch ex As Exception

            GlobalSettings.AgentPollInProgress = False
            GlobalSettings.OkayToProccess = True
            Common.LogHTTPException("PerformAgentPoll", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Each task handler applies the same three gates in order: not in the maintenance window, no
    ''' run of its own kind in progress, and no table refresh. Only then does it hand off to its
    ''' module. The handler only reads its InProgress flag and clears it when an exception escapes,
    ''' so one failure does not block later ticks.
    ''' </summary>
    Private Sub DiscoveryTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles DiscoveryTimer.Elapsed

        Try
            ' Check we are not in an existing maintenance window before starting any Discovery tasks
            If GlobalSettings.InMaintenanceWindow = False Then

                If GlobalSettings.DiscoveryInProgress = False Then

                    If GlobalSettings.TableRefreshInProgress = False Then

                        Discovery.QueryDiscoveryJobs()
                    Else
                        Common.AddLogging("Discovery", "Table Refresh is in progress, preventing checking for any new Discovery Jobs.")
                    End If

                Else
                    Common.AddLogging("Discovery", "One or more Discovery Jobs are currently in progress, preventing the Agent Timer for querying for any new Discovery Jobs.")
                End If

            Else
                Common.AddLogging("Discovery", "Maintenance Window is currently in effect, preventing checking for any new Discovery Jobs.")
            End If

        Catch ex As Exception
            GlobalSettings.DiscoveryInProgress = False
            Common.LogHTTPException("DiscoveryTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Applies the same gates as DiscoveryTimer_Elapsed, keyed on AccountHeartbeatInProgress,
    ''' before calling Heartbeats.QueryAccountHeartbeats.
    ''' </summary>
    Private Sub AccountHeartbeatTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles AccountHeartbeatTimer.Elapsed

        Try
            ' Check we are not in an existing maintenance window before starting any Account Heartbeat tasks
            If GlobalSettings.InMaintenanceWindow = False Then

                If GlobalSettings.AccountHeartbeatInProgress = False Then

                    If GlobalSettings.TableRefreshInProgress = False Then

                        Heartbeats.QueryAccountHeartbeats()
                    Else
                        Common.AddLogging("Heartbeat", "Table Refresh is in progress, preventing checking for any new Account Heartbeat tasks.")
                    End If

                Else
                    Common.AddLogging("Heartbeat", "One or more Account Heartbeats are currently in progress, preventing the Agent Timer for querying for any new Account Heartbeat tasks.")
                End If

            Else
                Common.AddLogging("Heartbeat", "Maintenance Window is currently in effect, preventing checking for any new Account Heartbeat Tasks.")
            End If

        Catch ex As Exception
            GlobalSettings.AccountHeartbeatInProgress = False
            Common.LogHTTPException("AccountHeartbeatTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Applies the same gates as DiscoveryTimer_Elapsed, keyed on HostHeartbeatInProgress, before
    ''' calling Heartbeats.QueryHostHeartbeats.
    ''' </summary>
    Private Sub HostHeartbeatTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles HostHeartbeatTimer.Elapsed

        Try
            ' Check we are not in an existing maintenance window before starting any Host Heartbeat tasks
            If GlobalSettings.InMaintenanceWindow = False Then

                If GlobalSettings.HostHeartbeatInProgress = False Then

                    If GlobalSettings.TableRefreshInProgress = False Then

                        Heartbeats.QueryHostHeartbeats()
                    Else
                        Common.AddLogging("Heartbeat", "Table Refresh is in progress, preventing checking for any Host Heartbeat tasks.")
                    End If

                Else
                    Common.AddLogging("Heartbeat", "One or more Host Heartbeats are currently in progress, preventing the Agent Timer for querying for any new Host Heartbeat tasks.")
                End If

            Else
                Common.AddLogging("Heartbeat", "Maintenance Window is currently in effect, preventing checking for any new Host Heartbeat Tasks.")
            End If

        Catch ex As Exception
            GlobalSettings.HostHeartbeatInProgress = False
            Common.LogHTTPException("HostHeartbeatTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Applies the same gates as DiscoveryTimer_Elapsed, keyed on PasswordResetInProgress, before
    ''' calling PasswordResets.QueryPasswordResets.
    ''' </summary>
    Private Sub PasswordResetTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles PasswordResetTimer.Elapsed

        Try
            ' Check we are not in an existing maintenance window before starting any Password Reset tasks
            If GlobalSettings.InMaintenanceWindow = False Then

                If GlobalSettings.PasswordResetInProgress = False Then

                    If GlobalSettings.TableRefreshInProgress = False Then

                        PasswordResets.QueryPasswordResets()
                    Else
                        Common.AddLogging("PasswordResets", "Table Refresh is in progress, preventing checking for any new Password Reset Tasks.")
                    End If

                Else
                    Common.AddLogging("PasswordResets", "One or more Password Resets Tasks are currently in progress, preventing the Agent Timer for querying for any new Password Reset Tasks.")
                End If

            Else
                Common.AddLogging("PasswordResets", "Maintenance Window is currently in effect, preventing checking for any new Password Reset Tasks.")
            End If

        Catch ex As Exception
            GlobalSettings.PasswordResetInProgress = False
            Common.LogHTTPException("PasswordResetTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Probes the apialive endpoint with a 30 s timeout and returns True only for HTTP 200. It also
    ''' sets OkayToProccess to True on success and False on any other status or exception, so every
    ''' probe changes whether processing is allowed. It is Shared and touches no instance timers.
    ''' </summary>
    Shared Function APIAlive() As Boolean

        Dim isAlive As Boolean = False

        Try
            Dim APIFunction = GlobalSettings.PasswordstateURL & "/remoteagent/apialive/" & GlobalSettings.SiteID

            Dim httpClient As New HttpClient
            httpClient.Timeout = New TimeSpan(0, 0, 30)
            httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            httpClient.DefaultRequestHeaders.Add("AgentBuildNo", GlobalSettings.BuildNo)

            Dim message As HttpResponseMessage = httpClient.GetAsync(APIFunction).Result

            If message.StatusCode = HttpStatusCode.OK Then
                isAlive = True
                GlobalSettings.OkayToProccess = True
            Else
                Common.AddLogging("General", "Error executing call APIAlive(). Error = " & message.StatusCode.ToString & " - " & message.ReasonPhrase.ToString)
                GlobalSettings.OkayToProccess = False
            End If

            message.Dispose()
            httpClient.Dispose()

        Catch ex As Exception
            GlobalSettings.OkayToProccess = False
            Dim innerDetails As String = ""
            ' A timeout or connection failure surfaces from .Result as an AggregateException, so
            ' the inner exception carries the useful detail.
            If ex.InnerException IsNot Nothing Then innerDetails = ex.InnerException.ToString
            Common.AddLogging("General", "Error executing call APIAlive(). Error = " & ex.Message.ToString & " - " & innerDetails)
        End Try

        Return isAlive

    End Function

    ''' <summary>
    ''' Runs every 300000 ms once Process_Timer starts it and does nothing until APIAlive succeeds.
    ''' It then posts the stored host discovery rows, encrypted and hex-encoded inside an
    ''' AgentPostResults payload with the job ID and elapsed time. After that it clears the job
    ''' tracking, empties HostDiscoveryResults and stops itself.
    ''' </summary>
    Private Sub HostDiscoveryRetryTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles HostDiscoveryRetryTimer.Elapsed

        Try
            If APIAlive() Then

                Dim APIFunction As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/hostdiscovery/" & GlobalSettings.SiteID

                Dim dt As DataTable = Common.QueryHostDiscoveryResults()

                Dim TextEncrypted As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(dt)))

                Dim Payload = New AgentPostResults With {
                    .EncryptedData = TextEncrypted,
                    .ElapsedTime = DiscoveryJobTracking.ElapsedTime,
                    .DiscoveryJobID = DiscoveryJobTracking.DiscoveryJobID
                }

                Dim httpContent As New StringContent(JsonConvert.SerializeObject(Payload), Encoding.UTF8, "application/json")

                Dim httpClient As New HttpClient
                httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
                Dim message As HttpResponseMessage = httpClient.PostAsync(APIFunction, httpContent).Result

                ' A non-OK reply is logged and reported, but the job is still cleared and the
                ' stored rows deleted below, so those rows are not posted again.
                If Not message.StatusCode = HttpStatusCode.OK Then
                    Common.AddLogging("Discovery", "HostDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                    Common.ReportErrorBackToAPI("HostDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                End If

                GlobalSettings.DiscoveryInProgress = False
                ' Setting DiscoveryJobID to "0" stops Process_Timer from restarting this timer on
                ' its next tick.
                DiscoveryJobTracking.DiscoveryJobID = "0"
                httpClient.Dispose()
                dt.Dispose()

                ' The SQLite file sits under App_Data in the agent folder, and the Using block
                ' closes the connection even if the delete throws.
                Using connection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                    Dim query As String = "DELETE FROM [HostDiscoveryResults]"
                    Dim command As SQLiteCommand = New SQLiteCommand(query, connection)

                    connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()

                End Using

                Common.AddLogging("Discovery", "Stopped HostDiscoveryRetryTimer as the API is once again available.")
                ' Process_Timer tests Enabled before restarting a retry timer, so Enabled is
                ' cleared as well as calling Stop.
                HostDiscoveryRetryTimer.Enabled = False
                HostDiscoveryRetryTimer.Stop()

            End If

        Catch ex As Exception
            ' The catch clears the job state but leaves this timer running, so the next tick tries
            ' the post again.
            GlobalSettings.DiscoveryInProgress = False
            DiscoveryJobTracking.DiscoveryJobID = "0"
            Common.LogHTTPException("HostDiscoveryRetryTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Follows the same flow as HostDiscoveryRetryTimer_Elapsed for account discovery rows, posting
    ''' to the accountdiscovery endpoint and emptying AccountDiscoveryResults.
    ''' </summary>
    Private Sub AccountDiscoveryRetryTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles AccountDiscoveryRetryTimer.Elapsed

        Try

            If APIAlive() Then

                Dim APIFunction As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/accountdiscovery/" & GlobalSettings.SiteID

                Dim dt As DataTable = Common.QueryAccountDiscoveryResults()

                Dim TextEncrypted As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(dt)))

                Dim Payload = New AgentPostResults With {
                    .EncryptedData = TextEncrypted,
                    .ElapsedTime = DiscoveryJobTracking.ElapsedTime,
                    .DiscoveryJobID = DiscoveryJobTracking.DiscoveryJobID
                }

                Dim httpContent As New StringContent(JsonConvert.SerializeObject(Payload), Encoding.UTF8, "application/json")

                Dim httpClient As New HttpClient
                httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
                Dim message As HttpResponseMessage = httpClient.PostAsync(APIFunction, httpContent).Result

                If Not message.StatusCode = HttpStatusCode.OK Then
                    Common.AddLogging("Discovery", "AccountDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                    Common.ReportErrorBackToAPI("AccountDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                End If

                GlobalSettings.DiscoveryInProgress = False
                DiscoveryJobTracking.DiscoveryJobID = "0"
                httpClient.Dispose()
                dt.Dispose()

                Using connection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                    Dim query As String = "DELETE FROM [AccountDiscoveryResults]"
                    Dim command As SQLiteCommand = New SQLiteCommand(query, connection)

                    connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()

                End Using

                Common.AddLogging("Discovery", "Stopped AccountDiscoveryRetryTimer as the API is once again available.")
                AccountDiscoveryRetryTimer.Enabled = False
                AccountDiscoveryRetryTimer.Stop()

            End If

        Catch ex As Exception
            GlobalSettings.DiscoveryInProgress = False
            DiscoveryJobTracking.DiscoveryJobID = "0"
            Common.LogHTTPException("AccountDiscoveryRetryTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Follows the same flow for password reset results. The payload carries no job ID, and
    ''' completion is tracked by the text flag ResetsInProgress, which Process_Timer checks before
    ''' restarting this timer.
    ''' </summary>
    Private Sub ResetsRetryTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles ResetsRetryTimer.Elapsed

        Try

            If APIAlive() Then

                Dim APIFunction As String = GlobalSettings.PasswordstateURL & "/remoteagentresets/passwordresets/" & GlobalSettings.SiteID

                Dim dt As DataTable = Common.QueryResetResults()
                Dim TextEncrypted As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(dt)))

                Dim Payload = New AgentPostResults With {
                    .EncryptedData = TextEncrypted,
                    .ElapsedTime = ResetsTracking.ElapsedTime
                }

                Dim httpContent As New StringContent(JsonConvert.SerializeObject(Payload), Encoding.UTF8, "application/json")

                Dim httpClient As New HttpClient
                httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
                Dim message As HttpResponseMessage = httpClient.PostAsync(APIFunction, httpContent).Result


                If Not message.StatusCode = HttpStatusCode.OK Then
                    Common.AddLogging("PasswordResets", "ResetsRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                    Common.ReportErrorBackToAPI("ResetsRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                End If

                GlobalSettings.PasswordResetInProgress = False
                ResetsTracking.ResetsInProgress = "False"
                httpClient.Dispose()
                dt.Dispose()

                Using connection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                    Dim query As String = "DELETE FROM [ResetResults]"
                    Dim command As SQLiteCommand = New SQLiteCommand(query, connection)

                    connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()

                End Using

                Common.AddLogging("PasswordResets", "Stopped ResetsRetryTimer_Elapsed as the API is once again available.")
                ResetsRetryTimer.Enabled = False
                ResetsRetryTimer.Stop()

            End If

        Catch ex As Exception
            GlobalSettings.PasswordResetInProgress = False
            ResetsTracking.ResetsInProgress = "False"
            Common.LogHTTPException("ResetsRetryTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Follows the same flow as HostDiscoveryRetryTimer_Elapsed for dependency discovery rows,
    ''' posting to the dependencydiscovery endpoint and emptying DependencyDiscoveryResults.
    ''' </summary>
    Private Sub DependencyDiscoveryRetryTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles DependencyDiscoveryRetryTimer.Elapsed

        Try

            If APIAlive() Then

                Dim APIFunction As String = GlobalSettings.PasswordstateURL & "/remoteagentdiscovery/dependencydiscovery/" & GlobalSettings.SiteID

                Dim dt As DataTable = Common.QueryDependencyDiscoveryResults()

                Dim TextEncrypted As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(dt)))

                Dim Payload = New AgentPostResults With {
                    .EncryptedData = TextEncrypted,
                    .ElapsedTime = DiscoveryJobTracking.ElapsedTime,
                    .DiscoveryJobID = DiscoveryJobTracking.DiscoveryJobID
                }

                Dim httpContent As New StringContent(JsonConvert.SerializeObject(Payload), Encoding.UTF8, "application/json")

                Dim httpClient As New HttpClient
                httpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
                Dim message As HttpResponseMessage = httpClient.PostAsync(APIFunction, httpContent).Result

                If Not message.StatusCode = HttpStatusCode.OK Then
                    Common.AddLogging("Discovery", "DependencyDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                    Common.ReportErrorBackToAPI("DependencyDiscoveryRetryTimer_Elapsed - Failed Postback = " & message.ReasonPhrase.ToString())
                End If

                GlobalSettings.DiscoveryInProgress = False
                DiscoveryJobTracking.DiscoveryJobID = "0"
                httpClient.Dispose()
                dt.Dispose()

                Using connection As SQLiteConnection = New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                    Dim query As String = "DELETE FROM [DependencyDiscoveryResults]"
                    Dim command As SQLiteCommand = New SQLiteCommand(query, connection)

                    connection.Open()
                    command.ExecuteNonQuery()
                    command.Dispose()

                End Using

                Common.AddLogging("Discovery", "Stopped DependencyDiscoveryRetryTimer as the API is once again available.")
                DependencyDiscoveryRetryTimer.Enabled = False
                DependencyDiscoveryRetryTimer.Stop()

            End If

        Catch ex As Exception
            GlobalSettings.DiscoveryInProgress = False
            DiscoveryJobTracking.DiscoveryJobID = "0"
            Common.LogHTTPException("DependencyDiscoveryRetryTimer_Elapsed", ex, True)

        End Try

    End Sub

    ''' <summary>
    ''' Retries the poll every 300000 ms, or every 900000 ms after a build mismatch, and starts all
    ''' task timers once a poll allows processing. AgentPollFrequency stays empty until a poll
    ''' returns a row, so an empty value means no poll has succeeded yet. When a poll has succeeded
    ''' but processing is still disallowed, nothing is logged and the timer keeps ticking.
    ''' </summary>
    Private Sub PollRetryTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles PollRetryTimer.Elapsed

        If APIAlive() Then
            PerformAgentPoll()
        End If

        If GlobalSettings.AgentPollFrequency = "" Then
            Common.AddLogging("General", "It appears the API is still not contactable. Will try again in 5 minutes.")
        Else
            If GlobalSettings.OkayToProccess Then
                Common.AddLogging("General", "It appears the API is now contactable. Starting other timers and normal processing.")
                ' Stopped before StartAllTimers so the retries end once the normal timers take
                ' over.
                PollRetryTimer.Stop()
                StartAllTimers()
            End If
        End If

    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the designer container only when called with disposing True. The base class is
        ' disposed in every case.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Hands this service to the service host. ServiceBase.Run blocks until the service stops,
        ' and the constructor has already run InitializeComponent.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New PasswordstateAgent}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Initialise_Timer = New System.Timers.Timer()
        Me.Process_Timer = New System.Timers.Timer()
        Me.AgentPollTimer = New System.Timers.Timer()
        Me.DiscoveryTimer = New System.Timers.Timer()
        Me.AccountHeartbeatTimer = New System.Timers.Timer()
        Me.HostHeartbeatTimer = New System.Timers.Timer()
        Me.PasswordResetTimer = New System.Timers.Timer()
        Me.HostDiscoveryRetryTimer = New System.Timers.Timer()
        Me.AccountDiscoveryRetryTimer = New System.Timers.Timer()
        Me.DependencyDiscoveryRetryTimer = New System.Timers.Timer()
        Me.ResetsRetryTimer = New System.Timers.Timer()
        Me.PollRetryTimer = New System.Timers.Timer()
        Me.ForceAgentPollTimer = New System.Timers.Timer()
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AgentPollTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DiscoveryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AccountHeartbeatTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HostHeartbeatTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PasswordResetTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HostDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AccountDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DependencyDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ResetsRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PollRetryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ForceAgentPollTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Initialise_Timer
        '
        Me.Initialise_Timer.Interval = 5000.0R
        '
        'Process_Timer
        '
        Me.Process_Timer.Interval = 60000.0R
        '
        'AgentPollTimer
        '
        Me.AgentPollTimer.Interval = 60000.0R
        '
        'DiscoveryTimer
        '
        Me.DiscoveryTimer.Interval = 60000.0R
        '
        'AccountHeartbeatTimer
        '
        Me.AccountHeartbeatTimer.Interval = 60000.0R
        '
        'HostHeartbeatTimer
        '
        Me.HostHeartbeatTimer.Interval = 60000.0R
        '
        'PasswordResetTimer
        '
        Me.PasswordResetTimer.Interval = 60000.0R
        '
        'HostDiscoveryRetryTimer
        '
        Me.HostDiscoveryRetryTimer.Interval = 300000.0R
        '
        'AccountDiscoveryRetryTimer
        '
        Me.AccountDiscoveryRetryTimer.Interval = 300000.0R
        '
        'DependencyDiscoveryRetryTimer
        '
        Me.DependencyDiscoveryRetryTimer.Interval = 300000.0R
        '
        'ResetsRetryTimer
        '
        Me.ResetsRetryTimer.Interval = 300000.0R
        '
        'PollRetryTimer
        '
        Me.PollRetryTimer.Interval = 300000.0R
        '
        'ForceAgentPollTimer
        '
        Me.ForceAgentPollTimer.Interval = 60000.0R
        '
        'PasswordstateAgent
        '
        Me.ServiceName = "Passwordstate Agent Service"
        CType(Me.Initialise_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Process_Timer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AgentPollTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DiscoveryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AccountHeartbeatTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HostHeartbeatTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PasswordResetTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HostDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AccountDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DependencyDiscoveryRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ResetsRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PollRetryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ForceAgentPollTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Fires 5000 ms after OnStart to run InitialiseService outside the start call, and stops
    ''' itself on its first tick.
    ''' </summary>
    Friend WithEvents Initialise_Timer As System.Timers.Timer
    ''' <summary>
    ''' Every 60000 ms, runs the daily tasks, updates the maintenance-window flag and refreshes
    ''' tables according to wall-clock time.
    ''' </summary>
    Friend WithEvents Process_Timer As System.Timers.Timer
    ''' <summary>
    ''' Drives the scheduled poll. Its interval follows AgentPollFrequency in minutes times 60000,
    ''' and the poll handlers use its value to tell whether the frequency has changed.
    ''' </summary>
    Friend WithEvents AgentPollTimer As System.Timers.Timer
    Friend WithEvents DiscoveryTimer As System.Timers.Timer
    Friend WithEvents AccountHeartbeatTimer As System.Timers.Timer
    Friend WithEvents HostHeartbeatTimer As System.Timers.Timer
    Friend WithEvents PasswordResetTimer As System.Timers.Timer
    ''' <summary>
    ''' The retry timers are Public and each ticks every 300000 ms. Process_Timer starts them, and
    ''' each one stops itself after a successful post.
    ''' </summary>
    Public WithEvents HostDiscoveryRetryTimer As System.Timers.Timer
    Public WithEvents AccountDiscoveryRetryTimer As System.Timers.Timer
    Public WithEvents DependencyDiscoveryRetryTimer As System.Timers.Timer
    Public WithEvents ResetsRetryTimer As System.Timers.Timer
    ''' <summary>
    ''' Covers both the first poll and build mismatches. PerformAgentPoll can change its interval to
    ''' 900000 ms.
    ''' </summary>
    Public WithEvents PollRetryTimer As System.Timers.Timer
    ''' <summary>
    ''' Ticks every 60000 ms but acts only when ForceAgentPollEveryMinute reads "true" in the config
    ''' file.
    ''' </summary>
    Friend WithEvents ForceAgentPollTimer As System.Timers.Timer
End Class
