Imports System.Reflection
Imports System.Threading.Tasks

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Uses reflection to swap the private static defaultEncoding field of Encoding, so
    ''' Encoding.Default returns first the host's value and then UTF-8. Under each one, in both FIPS
    ''' modes, non-ASCII text must survive AES plus the hex round trip, and a different key must not
    ''' give it back.
    ''' </summary>
    <Fact>
    Public Sub Crypto_RoundTripsInBothModesUnderAnyCodePageAndAWrongKeyDoesNot()
        ' Encoding.Default is the host's ANSI code page: the one-byte one set up here, then UTF-8.
        Dim codePage As FieldInfo = GetType(Text.Encoding).GetField("defaultEncoding", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Saved so the Finally block can put the host's encoding back for the tests that run
        ' afterwards.
        Dim hostCodePage As Object = codePage.GetValue(Nothing)
        Try
            For Each ansi As Object In {hostCodePage, Text.Encoding.UTF8}
                codePage.SetValue(Nothing, ansi)
                For Each mode As String In {"False", "True"}
                    GlobalSettings.FIPSMode = mode
                    GlobalSettings.EncryptionKey = Crypto.ToHexBytes(AgentSite.InTransitKey)
                    ' The text contains non-ASCII letters, so a mismatch between a one-byte code
                    ' page and UTF-8 inside encrypt or decrypt would show up here.
                    Dim cipher As String = Crypto.ToHexString(Crypto.AES_Encrypt("[{""Password"":""Ünïcode-Pass""}]"))
                    Assert.Equal("[{""Password"":""Ünïcode-Pass""}]", Crypto.AES_Decrypt(Crypto.ToHexBytes(cipher)))

                    ' Sixty-four hex digits decode to 32 bytes, different from the key that made
                    ' the cipher.
                    GlobalSettings.EncryptionKey = Crypto.ToHexBytes(New String("7"c, 64))
                    Dim decrypted As String = Nothing
                    ' A wrong key may throw CryptographicException or return other text. Both
                    ' leave the result unequal, so the exception is swallowed. Any other exception
                    ' type still fails the test.
                    Try
                        decrypted = Crypto.AES_Decrypt(Crypto.ToHexBytes(cipher))
                    Catch ex As Security.Cryptography.CryptographicException
                    End Try
                    Assert.NotEqual("[{""Password"":""Ünïcode-Pass""}]", decrypted)
                Next
            Next
        Finally
            ' Runs even after a failed assertion, so one failure does not leave a changed encoding
            ' or FIPS mode for other tests.
            codePage.SetValue(Nothing, hostCodePage)
            GlobalSettings.FIPSMode = "False"
        End Try
    End Sub

    ''' <summary>
    ''' Expects a half-open range from start to end: 22 to 6 wraps midnight, so 23:00 and 05:59 are
    ''' inside and 06:00 and 12:00 are not. With 2 to 3, 02:00 is in and 03:00 is out. When the ends
    ''' are equal (4 to 4), even 04:00 is out.
    ''' </summary>
    <Fact>
    Public Sub CheckTimeRange_WrapsPastMidnightAndIsEmptyForEqualEnds()
        ' A fixed date keeps the result independent of the clock the test runs at.
        Dim day As New Date(2026, 12, 15)
        Assert.True(Common.CheckTimeRange(day.AddHours(23), 22, 6))
        Assert.True(Common.CheckTimeRange(day.AddHours(5).AddMinutes(59), 22, 6))
        Assert.False(Common.CheckTimeRange(day.AddHours(6), 22, 6))
        Assert.False(Common.CheckTimeRange(day.AddHours(12), 22, 6))
        Assert.True(Common.CheckTimeRange(day.AddHours(2), 2, 3))
        Assert.False(Common.CheckTimeRange(day.AddHours(3), 2, 3))
        Assert.False(Common.CheckTimeRange(day.AddHours(4), 4, 4))
    End Sub

    <Fact>
    Public Sub QueryHostsToProcess_IncludesAndExcludesByNameTagOperatingSystemAndDatabase()
        Using site As New AgentSite()
            Const columns As String = "HostType DatabaseServerType SQLInstanceName DatabasePortNumber RemoteConnectionType RemoteConnectionPortNumber Tag"
            site.Serve("remoteagent/hosts", {
                Row(columns, "HostID", 1, "HostName", "web01", "OperatingSystem", "Windows Server 2016", "Tag", "Web", "DiscoveryJobID", 0),
                Row(columns, "HostID", 2, "HostName", "web02", "OperatingSystem", "Windows Server 2016", "DiscoveryJobID", 0),
                Row(columns, "HostID", 3, "HostName", "db01", "OperatingSystem", "Ubuntu", "Tag", "Data", "DatabaseServerType", "PostgreSQL", "DiscoveryJobID", 0),
                Row(columns, "HostID", 4, "HostName", "app01", "OperatingSystem", "Windows 10", "Tag", "Web", "DiscoveryJobID", 0)})
            ' Loads the served host rows into the local table, which is what QueryHostsToProcess
            ' reads. It must follow Serve.
            TableMaintenance.RefreshHostsTable(True)
            Const all As String = "Windows Server 2016:Ubuntu:Windows 10"
            ' Joins HostName in row order, so each expected string also pins the order, which is
            ' alphabetical by name in every case below.
            Dim names = Function(hosts As DataTable) String.Join(",", hosts.Rows.Cast(Of DataRow).Select(Function(r) r("HostName")))

            ' Arguments are include-name, include-tag, exclude-name, exclude-tag, colon-separated
            ' operating systems and account type. "web" matches web01 and web02 by part of the
            ' name.
            Assert.Equal("web01,web02", names(Common.QueryHostsToProcess("web", "", "", "", all, "Hosts")))
            ' "dat" finds the tag "Data", so tag matching is by part and ignores case.
            Assert.Equal("db01", names(Common.QueryHostsToProcess("", "dat", "", "", all, "Hosts")))
            ' Include by name and include by tag combine as a union: app01 by name, db01 by tag.
            Assert.Equal("app01,db01", names(Common.QueryHostsToProcess("app", "Data", "", "", all, "Hosts")))
            ' Excluding the tag Web removes web01 and app01.
            Assert.Equal("db01,web02", names(Common.QueryHostsToProcess("", "", "", "Web", all, "Hosts")))
            Assert.Equal("app01", names(Common.QueryHostsToProcess("", "", "web", "Data", all, "Hosts")))
            ' Leaving Ubuntu out of the operating system list drops db01.
            Assert.Equal("app01,web01,web02", names(Common.QueryHostsToProcess("", "", "", "", "Windows Server 2016:Windows 10", "Hosts")))
            ' A database account type keeps only hosts whose DatabaseServerType matches. No host
            ' is MySQL, so the next query is empty.
            Assert.Equal("db01", names(Common.QueryHostsToProcess("", "", "", "", all, "PostgreSQL Database Accounts")))
            Assert.Equal("", names(Common.QueryHostsToProcess("", "", "", "", all, "MySQL Database Accounts")))
        End Using
    End Sub

    ''' <summary>
    ''' Expects the ® and ™ marks and the trailing space to be ignored, and "Standard" to map to the
    ''' base 2012 row. A Datacenter name with no exact row gets "" instead of falling back to the
    ''' base row.
    ''' </summary>
    <Fact>
    Public Sub ReturnOSMatch_NeedsTheExactNameForDatacenter()
        Dim systems As New DataTable
        systems.Columns.Add("OperatingSystem")
        systems.Columns.Add("ADAttribute")
        systems.Rows.Add("Windows Server 2012", "Windows Server 2012")
        systems.Rows.Add("Windows Server 2012 R2 Datacenter", "Windows Server 2012 R2 Datacenter")

        Assert.Equal("Windows Server 2012", Common.ReturnOSMatch("Windows Server® 2012 Standard", systems))
        Assert.Equal("Windows Server 2012 R2 Datacenter", Common.ReturnOSMatch("Windows Server™ 2012 R2 Datacenter ", systems))
        Assert.Equal("", Common.ReturnOSMatch("Windows Server 2012 Datacenter", systems))
    End Sub

    ''' <summary>
    ''' Only NEVER01 may be posted. Single() fails if zero rows or more than one row reach the
    ''' server.
    ''' </summary>
    <Fact>
    Public Sub HostDiscovery_JudgesEachComputersLastLogonOnItsOwn()
        Using site As New AgentSite()
            Dim job = JobTests.HostsJob()
            job("OperatingSystems") = "Windows 10"
            job("LastLogon") = "2024-06-01"
            site.Serve("remoteagentdiscovery/discoveryjobs", {job})
            site.Fire("DiscoveryTimer_Elapsed")

            ' The directory returns IDLE01 (logged on in 2012) before NEVER01 (never logged on).
            Assert.Equal("never01.corp.test", site.ReceivedRows("remoteagentdiscovery/hostdiscovery").Rows.Cast(Of DataRow).Single()("HostName"))
        End Using
    End Sub

    <Fact>
    Public Sub DependencyDiscovery_ClassifiesLocalAndDomainAccounts()
        Using site As New AgentSite(FillTables:=False)
            Dim found As String = "[{""UserName"":"".\\backup"",""DependencyType"":""Scheduled Task"",""DependencyName"":""a""}," &
                "{""UserName"":""WEB01\\localsvc"",""DependencyType"":""Windows Service"",""DependencyName"":""b""}," &
                "{""UserName"":""svc_upn@corp.test"",""DependencyType"":""IIS Application Pool"",""DependencyName"":""c""}," &
                "{""UserName"":""CORP\\svc_sql"",""DependencyType"":""Windows Service"",""DependencyName"":""d""}," &
                "{""UserName"":""corp.test\\svc_fqdn"",""DependencyType"":""Windows Service"",""DependencyName"":""e""}," &
                "{""UserName"":""OTHER\\nobody"",""DependencyType"":""Windows Service"",""DependencyName"":""f""}," &
                "{""UserName"":""taskuser"",""DependencyType"":""Scheduled Task"",""DependencyName"":""g""}]"
            ' The JSON goes in wrapped in single quotes. In the expected results, "11" and "12"
            ' come back as the validation script IDs and "1" and "2" as the account type IDs, with
            ' CORP and corp.test as the domain names.
            Dim rows As DataTable = Discovery.QueryHostForDependencyDiscovery("1", "web01.corp.test", "Windows Server 2016", "'" & found & "'", "Windows", "\", "[UserName]", "", "4", "11", "12", "2", "1", "CORP", "corp.test")

            ' The domain or host prefix is stripped from UserName, so only the bare account name
            ' is compared.
            Dim classified = rows.Rows.Cast(Of DataRow).Select(Function(r) r("UserName").ToString() & "=" & r("AccountType").ToString() & "/" & r("AccountTypeID").ToString() & "/" & r("ValidationScriptID").ToString()).ToArray()
            ' Local means ".\" or the host's short name. Domain means a UPN, the NetBIOS prefix or
            ' the FQDN prefix. OTHER\nobody produces no row, and the bare taskuser is kept with
            ' empty type, type ID and script ID.
            Assert.Equal({"backup=Windows/2/12", "localsvc=Windows/2/12", "svc_upn=Active Directory/1/11", "svc_sql=Active Directory/1/11", "svc_fqdn=Active Directory/1/11", "taskuser=/"  & "/"}, classified)
            ' Index 5 is the taskuser row, the one left unclassified.
            Assert.Contains("could not be determined if the account was a Domain or Local account", rows.Rows(5)("Results").ToString())
        End Using
    End Sub

    ''' <summary>
    ''' An empty SiteID and a missing URL key lead to different log messages, but both must stop the
    ''' service before polling starts.
    ''' </summary>
    <Fact>
    Public Sub GetAppSettings_StopsTheStartOnAnEmptyOrMissingKey()
        Using site As New AgentSite(FillTables:=False)
            Dim settings = site.ServiceSettings()
            settings("SiteID") = ""
            Dim log As String = site.RunService(settings, "SiteID value was not found")
            Assert.Contains("SiteID value was not found in PasswordstateAgent.exe.config file.", log)
            Assert.DoesNotContain("Started Agent Poll Process.", log)
        End Using
        Using site As New AgentSite(FillTables:=False)
            Dim settings = site.ServiceSettings()
            settings.Remove("URL")
            Dim log As String = site.RunService(settings, "could not be found")
            Assert.Contains("it appears either the SiteID, InTransitKey or URL keys could not be found", log)
            Assert.DoesNotContain("Started Agent Poll Process.", log)
        End Using
    End Sub

    ''' <summary>
    ''' Commands are served out of OrderIndex order, so the expected "enable" first shows that they
    ''' are sorted. "~~" joins the entries of each list and "^^" joins a command to its wait-for
    ''' output.
    ''' </summary>
    <Fact>
    Public Sub ScriptVariables_FillTokensEscapeQuotesAndBuildTheTemplateLists()
        Using site As New AgentSite()
            site.Serve("remoteagent/scriptcommands", {
                New With {.ScriptCommandID = 2, .Command = "passwd '[UserName]'", .WaitForOutput = "New password:", .Comment = "", .ScriptID = 9, .OrderIndex = "2"},
                New With {.ScriptCommandID = 1, .Command = "enable", .WaitForOutput = "#", .Comment = "", .ScriptID = 9, .OrderIndex = "1"}})
            site.Serve("remoteagent/scriptconditions", {
                New With {.ScriptConditionID = 1, .ResultsMatch = "denied", .ResultsType = "Error Condition", .ScriptID = 9},
                New With {.ScriptConditionID = 2, .ResultsMatch = "changed", .ResultsType = "Success Condition", .ScriptID = 9},
                New With {.ScriptConditionID = 3, .ResultsMatch = "bad", .ResultsType = "Error Condition", .ScriptID = 9}})
            TableMaintenance.RefreshScriptCommandsTable(True)
            TableMaintenance.RefreshScriptConditionsTable(True)

            Dim script As String = PasswordResets.UpdateScriptVariables("9", "[SSHCommands]|[SuccessConditions]|[ErrorConditions]|[UserName]|[NewPassword]|[GenericField1]|[GenericField10]|[PasswordstateBinFolderPath]|[ChilkatLicenseKey]|[DependencyName]",
                1, 1, "", "svc", "", "O'Brien’s", "", "g1", "", "", "", "", "", "", "", "", "g10", "", "", "", False, "", "", "", "host", "", "", "", "W3SVC", "", "", "False", "True")

            ' Single quotes, including the one inside the command template and the typographic
            ' apostrophe, come out doubled as straight quotes. [ChilkatLicenseKey] is left
            ' untouched. The bin folder path is the site folder, and [DependencyName] takes W3SVC.
            Assert.Equal("enable^^#~~passwd ''svc''^^New password:|changed|bad~~denied|svc|O''Brien''s|g1|g10|" & site.Folder & "|[ChilkatLicenseKey]|W3SVC", script)
        End Using
    End Sub

    ''' <summary>
    ''' The script first creates the file named in GenericField1 and then sleeps for three seconds.
    ''' Seeing that file shows the reset has started, so the server can be stopped before the result
    ''' is posted.
    ''' </summary>
    <Fact>
    Public Sub ResetResults_AreStoredWhileTheServerIsDownAndResentByTheRetryTimer()
        Using site As New AgentSite()
            Dim started As String = Path.Combine(site.Folder, "started")
            site.Serve("remoteagent/scripts", {New With {.ScriptID = 5, .ScriptName = "Slow Reset", .Script = "New-Item -Path '[GenericField1]' -ItemType File | Out-Null; Start-Sleep -Seconds 3; 'Success'", .Inbuilt = False}})
            TableMaintenance.RefreshScriptsTable(True)
            site.Serve("remoteagentresets/passwordresets", {ResetTask("ScriptID", 5, "GenericField1", started, "ResetTaskQueueID", 77)})

            Dim reset As Task = Task.Run(Sub() site.Fire("PasswordResetTimer_Elapsed"))
            ' Also stops when the reset task ends, so a reset that fails before creating the file
            ' cannot hang the loop.
            While Not File.Exists(started) AndAlso Not reset.IsCompleted
                Threading.Thread.Sleep(100)
            End While
            ' The server goes down during the sleep, so posting the "Success" result fails and
            ' must be stored locally instead.
            site.StopServer()
            reset.Wait()

            Assert.Equal("77|Success", String.Join("|", site.Query("SELECT ResetTaskQueueID, Outcome FROM ResetResults").Rows(0).ItemArray))
            site.Fire("Process_Timer_Elapsed")
            ' A pass of the process timer is expected to see the stored result and enable the
            ' retry timer.
            Assert.True(site.Agent.ResetsRetryTimer.Enabled)
            ' Stopped so that only the manual Fire below delivers the retry, not a timer tick
            ' running alongside it.
            site.Agent.ResetsRetryTimer.Stop()

            site.StartServer()
            site.Fire("ResetsRetryTimer_Elapsed")
            Assert.Equal("77", site.ReceivedRows("remoteagentresets/passwordresets").Rows(0)("ResetTaskQueueID").ToString())
            ' After a successful resend the stored row is removed and the in-progress flag is
            ' cleared.
            Assert.Equal(0, site.Query("SELECT * FROM ResetResults").Rows.Count)
            Assert.Equal("False", ResetsTracking.ResetsInProgress)
        End Using
    End Sub

End Class
