Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One agent site for a test: its own agent folder (the shipped schema and a logs folder), the
''' central server's stand-in hosted in this process on a free port with its own data folder, and
''' the service class as the agent creates it.
''' </summary>
Public Class AgentSite
    Implements IDisposable

    ''' <summary>
    ''' Builds a throwaway agent site for one test: a fresh temp folder with a SQLite database made
    ''' from the shipped PasswordstateAgent.sql, a copy of the shipped JSON answers, and a
    ''' CentralServer on a free loopback port that serves them. The constructor then puts the
    ''' process-wide GlobalSettings and tracking fields into the state a started agent has, so every
    ''' test starts alike; because those fields are shared, the assembly turns off parallel tests.
    ''' Tests change answers with Serve, read the agent's posts with Received and ReceivedRows, look
    ''' at the database with Query, and raise timer handlers with Fire.
    ''' </summary>
    Public Const SiteID As String = "TESTSITE1"
    Public Const InTransitKey As String = "8da5850ffe16010b1a890975da482627b1c54c3c949bde0b2ff68df2b5a50283"
    Public Const DirectoryAdmin As String = "cn=admin,dc=corp,dc=test"
    Public Const DirectoryPassword As String = "AdminPassw0rd"
    ''' <summary>
    ''' The DIRECTORY_PORT environment variable overrides the directory port; when it is unset, If
    ''' falls back to 3890.
    ''' </summary>
    Public Shared ReadOnly DirectoryHost As String = "localhost:" & If(Environment.GetEnvironmentVariable("DIRECTORY_PORT"), "3890")
    Public Shared ReadOnly Here As String = Path.GetDirectoryName(GetType(AgentSite).Assembly.Location)

    ''' <summary>
    ''' The "N" format gives 32 hex digits without dashes, so each site gets its own folder and
    ''' database.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "agent-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DataFolder As String = Path.Combine(Folder, "server")
    Public ReadOnly Port As Integer
    Public ReadOnly Agent As PasswordstateAgent
    Private Server As CentralServer

    Public Sub New(Optional FillTables As Boolean = True)
        Directory.CreateDirectory(Path.Combine(Folder, "logs"))
        Directory.CreateDirectory(Path.Combine(Folder, "App_Data"))
        Using db As New SQLiteConnection("data source=" & Path.Combine(Folder, "App_Data", "PasswordstateAgent.db"))
            db.Open()
            ' The whole schema script runs as one command text on the newly opened connection,
            ' which creates the database file.
            Using command As New SQLiteCommand(File.ReadAllText(Path.Combine(Here, "PasswordstateAgent.sql")), db)
                command.ExecuteNonQuery()
            End Using
        End Using

        Dim shipped As String = Path.Combine(Here, "data")
        For Each source As String In Directory.GetFiles(shipped, "*.json", SearchOption.AllDirectories)
            ' Cutting shipped.Length + 1 characters drops the data folder and its separator, so
            ' ...\data\remoteagent\hosts.json is copied to DataFolder\remoteagent\hosts.json, the
            ' tree the server maps URL paths onto.
            Dim target As String = Path.Combine(DataFolder, source.Substring(shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target)
        Next

        ' Binding port 0 lets the operating system pick a free port; the probe is stopped at once
        ' so the CentralServer can listen on that number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        StartServer()

        ' What InitialiseService, GetAppSettings and the agent poll set in a running agent.
        GlobalSettings.AgentFolder = Folder
        GlobalSettings.SiteID = SiteID
        GlobalSettings.InTransitKey = InTransitKey
        GlobalSettings.FIPSMode = "False"
        ' There is no trailing slash here because the agent appends paths such as
        ' /remoteagent/..., which land under the server's "/api/" prefix.
        GlobalSettings.PasswordstateURL = "http://localhost:" & Port & "/api"
        GlobalSettings.EncryptionKey = Crypto.ToHexBytes(InTransitKey)
        ' The checksum is SiteID encrypted with the key set just above, which is exactly what the
        ' server's Authorised decrypts and compares.
        GlobalSettings.APIChecksum = Crypto.ToHexString(Crypto.AES_Encrypt(SiteID))
        GlobalSettings.OkayToProccess = True
        GlobalSettings.AgentPollInProgress = False
        GlobalSettings.InMaintenanceWindow = False
        GlobalSettings.TableRefreshInProgress = False
        GlobalSettings.DiscoveryInProgress = False
        GlobalSettings.PasswordResetInProgress = False
        GlobalSettings.AccountHeartbeatInProgress = False
        GlobalSettings.HostHeartbeatInProgress = False
        GlobalSettings.AgentPollFrequency = "5"
        GlobalSettings.MaintenanceStart = "02"
        GlobalSettings.MaintenanceFinish = "03"
        GlobalSettings.OpenTimeout = "30"
        GlobalSettings.OperationTimeout = "60"
        GlobalSettings.HBPingRequests = "1"
        GlobalSettings.PingPacketSize = "32"
        GlobalSettings.HBPingTimeout = "200"
        GlobalSettings.HBOpenPortTimeout = "1000"
        GlobalSettings.GatewayURL = ""
        ' Clearing the tracking fields stops a job or reset that an earlier test left pending from
        ' being sent again.
        DiscoveryJobTracking.DiscoveryJobID = "0"
        DiscoveryJobTracking.JobType = ""
        ResetsTracking.ResetsInProgress = "False"

        Agent = New PasswordstateAgent()
        ' With FillTables False the local tables stay empty, for tests that start the real service
        ' and let it fill them.
        If FillTables Then
            TableMaintenance.CheckTableData()
            Common.QuerySystemSettings()
        End If
    End Sub

    Public Sub StartServer()
        ' A new server on the same port and data folder, so served answers and recorded posts
        ' carry over across StopServer and StartServer.
        Server = New CentralServer("http://localhost:" & Port & "/api/", DataFolder, SiteID, InTransitKey, "False")
        Server.Start()
    End Sub

    ''' <summary>
    ''' Closing the listener makes the agent's calls fail to connect until StartServer runs.
    ''' </summary>
    Public Sub StopServer()
        Server.Stop()
    End Sub

    ''' <summary>The rows the stand-in answers for a path.</summary>
    Public Sub Serve(Name As String, Rows As Object)
        ' Replaces the answer for Name; WriteAllText creates no folders, so the folder for Name
        ' must already exist under DataFolder.
        File.WriteAllText(Path.Combine(DataFolder, Name & ".json"), JsonConvert.SerializeObject(Rows))
    End Sub

    Public Function Served(Name As String) As JArray
        Return JArray.Parse(File.ReadAllText(Path.Combine(DataFolder, Name & ".json")))
    End Function

    ''' <summary>Every post the stand-in recorded for a path.</summary>
    Public Function Received(Name As String) As List(Of JObject)
        Dim file As String = Path.Combine(DataFolder, "received", Name & ".jsonl")
        ' No file means nothing was posted to that path yet, so an empty list is returned rather
        ' than an error.
        If Not IO.File.Exists(file) Then Return New List(Of JObject)
        Return IO.File.ReadAllLines(file).Select(Function(line) JObject.Parse(line)).ToList()
    End Function

    ''' <summary>The rows of the last post to a path.</summary>
    Public Function ReceivedRows(Name As String) As DataTable
        Dim posts As List(Of JObject) = Received(Name)
        ' When nothing came, the agent's logs say why.
        If posts.Count = 0 Then Throw New InvalidOperationException("Nothing was posted to " & Name & "." & vbLf & String.Join(vbLf, Directory.GetFiles(Path.Combine(Folder, "logs")).Select(Function(f) File.ReadAllText(f))))
        ' Data holds the decrypted JSON text the agent posted, so it parses back into the
        ' DataTable the agent sent.
        Return JsonConvert.DeserializeObject(Of DataTable)(posts.Last()("Data").ToString())
    End Function

    Public Function Log(LogType As String) As String
        ' Reads today's LogType_yyyyMMdd.log and returns "" when it is absent, so Contains checks
        ' fail instead of throwing.
        Dim file As String = Path.Combine(Folder, "logs", LogType & "_" & Date.Now.ToString("yyyyMMdd") & ".log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Function Query(Sql As String) As DataTable
        Dim table As New DataTable
        ' Each query opens and closes its own connection, so the test holds no lock on the
        ' database between calls.
        Using db As New SQLiteConnection("data source=" & Path.Combine(Folder, "App_Data", "PasswordstateAgent.db"))
            db.Open()
            Using command As New SQLiteCommand(Sql, db)
                table.Load(command.ExecuteReader())
            End Using
        End Using
        Return table
    End Function

    ''' <summary>Raises one of the service's timer handlers, as its timer does.</summary>
    Public Sub Fire(Handler As String)
        ' Handlers are private instance methods taking sender and event arguments, both passed as
        ' Nothing; a wrong name makes GetMethod return Nothing, and exceptions come back wrapped
        ' by Invoke.
        GetType(PasswordstateAgent).GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Agent, New Object() {Nothing, Nothing})
    End Sub

    ''' <summary>The appSettings of a PasswordstateAgent.exe.config that points at this site's stand-in.</summary>
    Public Function ServiceSettings() As Dictionary(Of String, String)
        ' URL has no /api suffix, unlike PasswordstateURL above.
        Return New Dictionary(Of String, String) From {{"SiteID", SiteID}, {"InTransitKey", InTransitKey}, {"URL", "http://localhost:" & Port}, {"FIPSMode", "False"}, {"ForceAgentPollEveryMinute", "False"}}
    End Function

    ''' <summary>
    ''' Runs the agent as its user does, with mono-service, from this agent folder and with these
    ''' settings, until its General log holds Expected (60 s at most), and returns that log.
    ''' </summary>
    Public Function RunService(Settings As Dictionary(Of String, String), Expected As String) As String
        ' Overwrite is True, so the service can be run more than once in the same site.
        For Each name As String In {"PasswordstateAgent.exe", "Newtonsoft.Json.dll", "System.Data.SQLite.dll", "System.Management.Automation.dll", "libe_sqlite3.so"}
            File.Copy(Path.Combine(Here, name), Path.Combine(Folder, name), True)
        Next
        File.WriteAllText(Path.Combine(Folder, "PasswordstateAgent.exe.config"), "<configuration><appSettings>" & String.Concat(Settings.Select(Function(s) "<add key=""" & s.Key & """ value=""" & s.Value & """ />")) & "</appSettings></configuration>")

        ' A killed service leaves its lock file behind, and mono-service won't start beside one.
        File.Delete(Path.Combine(Folder, "service.lock"))
        ' -l names the lock file deleted above; --no-daemon keeps the service in this Process so
        ' it can be killed.
        Dim startInfo As New ProcessStartInfo("mono-service", "-l:service.lock --no-daemon PasswordstateAgent.exe")
        startInfo.WorkingDirectory = Folder
        startInfo.UseShellExecute = False
        Using service As Process = Process.Start(startInfo)
            Dim deadline As Date = Now.AddSeconds(60)
            ' Polls the log every 250 ms; the extra second after a match lets the lines written
            ' next reach the log before the kill.
            While Not Log("General").Contains(Expected) AndAlso Now < deadline
                Thread.Sleep(250)
            End While
            Thread.Sleep(1000)
            If Not service.HasExited Then service.Kill()
            service.WaitForExit()
        End Using
        ' The log is returned even when Expected never came, so the caller's asserts decide.
        Return Log("General")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server stops before the folder is deleted, and the deletion is recursive, so the
        ' database, logs and received posts all go.
        Server.Stop()
        Agent.Dispose()
        Directory.Delete(Folder, True)
    End Sub

End Class
