' Stand-in for the central password server that drives the agent over HTTP. That server commands
' other machines and is not rebuilt: this one only lets the agent's own code run. It answers each
' GET with the table held for its path in the data folder (data\<path>.json, a JSON array of rows),
' encrypted with the agent's own Crypto, and records each POST it decrypts under data\received\.
' The AgentPoll answer always says SubscriptionActive "False": the agent's licence check stays in
' force. It runs on its own (Sub Main, settings in CentralServer.exe.config) or inside a test.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PasswordstateAgent.Passwordstate

Public Class CentralServer

    Private ReadOnly Listener As New HttpListener
    Private ReadOnly DataFolder As String
    Private ReadOnly SiteID As String

    Public Sub New(Prefix As String, DataFolder As String, SiteID As String, InTransitKey As String, FIPSMode As String)
        Me.DataFolder = DataFolder
        Me.SiteID = SiteID
        GlobalSettings.EncryptionKey = Crypto.ToHexBytes(InTransitKey)
        GlobalSettings.FIPSMode = FIPSMode
        Listener.Prefixes.Add(Prefix)
    End Sub

    Public Shared Sub Main(args As String())
        Dim settings = ConfigurationManager.AppSettings
        Dim folder As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Dim prefix As String = "http://" & settings("ListenAddress") & ":" & settings("Port") & "/api/"
        Dim server As New CentralServer(prefix, Path.GetFullPath(folder), settings("SiteID"), settings("InTransitKey"), settings("FIPSMode"))
        server.Start()
        Console.WriteLine("Central server stand-in listening on " & prefix & ", data folder " & Path.GetFullPath(folder))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim worker As New Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Serve()
        While Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        ' "/api/remoteagent/hosts/SITEID" is the path "remoteagent/hosts".
        Dim segments As String() = context.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim name As String = String.Join("/", segments, 1, segments.Length - 2)
        Dim response As HttpListenerResponse = context.Response
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & context.Request.HttpMethod & " " & name)

        If Not Authorised(context.Request.Headers("APIChecksum")) Then
            response.StatusCode = 401
        ElseIf context.Request.HttpMethod = "POST" Then
            Using reader As New StreamReader(context.Request.InputStream)
                Dim post = JsonConvert.DeserializeObject(Of AgentPostResults)(reader.ReadToEnd())
                Record(name, post.ElapsedTime, post.DiscoveryJobID, Crypto.AES_Decrypt(Crypto.ToHexBytes(post.EncryptedData)))
            End Using
        ElseIf name = "remoteagent/tablerefreshcomplete" Then
            Record(name, "", "", "")
        ElseIf name <> "remoteagent/apialive" Then
            Dim file As String = Path.Combine(DataFolder, name & ".json")
            If Not IO.File.Exists(file) Then
                response.StatusCode = 404
                Return
            End If
            Dim table As JArray = JArray.Parse(IO.File.ReadAllText(file))
            If name = "remoteagent/AgentPoll" Then
                For Each row As JObject In table
                    row("SubscriptionActive") = "False"
                Next
            End If
            Dim body As Byte() = Text.Encoding.ASCII.GetBytes(Crypto.ToHexString(Crypto.AES_Encrypt(table.ToString(Formatting.None))))
            response.OutputStream.Write(body, 0, body.Length)
        End If
    End Sub

    ''' <summary>
    ''' The APIChecksum header is this site's SiteID, encrypted with the InTransitKey.
    ''' </summary>
    Private Function Authorised(APIChecksum As String) As Boolean
        Try
            Return Crypto.AES_Decrypt(Crypto.ToHexBytes(APIChecksum)) = SiteID
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one JSON line to received\<path>.jsonl: what came, with its ElapsedTime and
    ''' DiscoveryJobID.
    ''' </summary>
    Private Sub Record(Name As String, ElapsedTime As String, DiscoveryJobID As String, Data As String)
        Dim file As String = Path.Combine(DataFolder, "received", Name & ".jsonl")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim line As String = JsonConvert.SerializeObject(New With {.Received = Now, ElapsedTime, DiscoveryJobID, Data})
        IO.File.AppendAllText(file, line & vbLf)
        Console.WriteLine("    " & line)
    End Sub

End Class
