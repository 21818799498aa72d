' Runs two scheduled health checks for a site. Account heartbeats test stored credentials by
' filling placeholder tokens in a validation PowerShell script and running it, while host
' heartbeats test reachability by ping with a TCP port fallback. Each Query method fetches its
' work list from the API as hex-encoded, AES-encrypted JSON and builds a results DataTable row by
' row. It then encrypts that table the same way and posts it back to the same URL with an
' elapsed-time string. Both set a shared GlobalSettings in-progress flag while running, and
' ReturnValidationScript, HostOnline, Ping and HostPortOpen are helpers called from their loops.
Imports System.Net.Http
Imports System.IO
Imports System.Text
Imports PasswordstateAgent.PasswordstateAgent
Imports System.Net

Namespace Passwordstate
Public Class Heartbeats

    ''' <summary>
    ''' Queries the API for scheduled Account Heartbeats
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub QueryAccountHeartbeats()

        ' PowerShellScript, PowerShellResult and UserName are shared across loop iterations; each
        ' iteration reassigns them before use, so no value from a previous account carries over.
        Dim PowerShellScript As String = ""
        Dim PowerShellResult As String = ""
        Dim UserName As String = ""
        Dim DateTimeNow As DateTime = Now()
        Dim NumberOfAccounts As Integer = 0

        ' Data Table to hold the Account Heartbeat Results
        Dim dt_Results As DataTable = New DataTable
        ' Column order here fixes the positional order of every Rows.Add call below: PasswordID,
        ' PasswordListID, UserName, CombinedTreePath, HeartbeatStatus, ScriptResults, HostID,
        ' HostName, AccountType, UnknownError. The two ID columns are typed Integer, so the
        ' strings passed to Rows.Add are converted on insert and must be numeric.
        dt_Results.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt_Results.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt_Results.Columns.Add("UserName")
        dt_Results.Columns.Add("CombinedTreePath")
        dt_Results.Columns.Add("HeartbeatStatus")
        dt_Results.Columns.Add("ScriptResults")
        dt_Results.Columns.Add("HostID")
        dt_Results.Columns.Add("HostName")
        dt_Results.Columns.Add("AccountType")
        ' UnknownError is "True" only when the script output is neither "success" nor contains the
        ' incorrect-credentials text, which separates credential failures from script or
        ' connection faults.
        dt_Results.Columns.Add("UnknownError")

        ' Loaded once before the loop and searched per account by ScriptID through
        ' ReturnValidationScript.
        Dim dt_ValidationScripts As DataTable = Common.QueryValidationScripts()

        ' TickCount counts milliseconds, and the difference taken later gives the run time,
        ' including the one-second pause before posting.
        Dim startTime As Integer = 0
        startTime = Environment.TickCount

        Try

            ' Cleared again on the non-OK branch, after the Try body and in the Catch, so it stays
            ' True only while this method is running.
            GlobalSettings.AccountHeartbeatInProgress = True
            ' AgentFolder fills the [PasswordstateBinFolderPath] token in every script, in both
            ' branches.
            Dim PasswordstateBinFolder As String = GlobalSettings.AgentFolder

            Common.AddLogging("Heartbeat", "Starting querying for scheduled Account Heartbeats.")

            ' Get a list of Account Heartbeats that need to take place
            Dim url As String = String.Format("{0}/remoteagentheartbeat/accounts/{1}", GlobalSettings.PasswordstateURL, GlobalSettings.SiteID)
            ' The same client and url are used again for the results POST further down.
            Dim client As New HttpClient()
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            ' .Result blocks synchronously on the async call; a network failure surfaces as an
            ' exception handled by the Catch at the end.
            Dim response As HttpResponseMessage = client.GetAsync(url).Result
            If response.StatusCode = HttpStatusCode.OK Then
                ' The body is a hex string that is turned into bytes, AES-decrypted to JSON and
                ' deserialized into a DataTable whose columns come from the JSON. Every dr("...")
                ' lookup below therefore depends on the API supplying that column name.
                Dim dt_Accounts As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync().Result)))
                ' NumberOfAccounts is used only in the log messages.
                NumberOfAccounts = dt_Accounts.Rows.Count()

                ' If Account Heartbeats were returned
                If dt_Accounts.Rows.Count > 0 Then

                    Common.AddLogging("Heartbeat", "Started processing Account Heartbeats for " & NumberOfAccounts.ToString() & " different accounts.")

                    Dim ValidationScript As String = ""

                    ' For each Entry returned from the API, check the password now
                    For Each dr As DataRow In dt_Accounts.Rows

                        ' Get the Validation Script
                        ValidationScript = ReturnValidationScript(dt_ValidationScripts, dr("ScriptID"))
                        ' An empty result means no ScriptID matched; the account is logged and
                        ' reported but gets no row in dt_Results, so the API receives no result
                        ' for it.
                        If ValidationScript = "" Then
                            Common.AddLogging("Heartbeat", "API Call error for QueryAccountHeartbeats - Validation Script not found. Please Refresh all Remote Tables for the Site Location with SiteID = '" & GlobalSettings.SiteID & "'.")
                            Common.ReportErrorBackToAPI("API Call error for QueryAccountHeartbeats - Validation Script not found. Please Refresh all Remote Tables for the Site Location with SiteID = '" & GlobalSettings.SiteID & "'.")

                            ' Look for an Active Directory type account
                        ElseIf dr("AccountType").ToString() = "Active Directory" Then

                            ' Each account starts from the unmodified script text, so tokens
                            ' replaced for the previous account never leak into this one.
                            PowerShellScript = ValidationScript

                            ' Replace variables in script
                            PowerShellScript = Replace(PowerShellScript, "[PasswordstateBinFolderPath]", PasswordstateBinFolder)
                            ' An "@" marks a user principal name, which is used as it is;
                            ' otherwise the NetBIOS domain is prefixed, e.g. "CORP" and "jdoe"
                            ' give "CORP\jdoe".
                            If dr("UserName").ToString.Contains("@") Then
                                UserName = dr("UserName").ToString
                            Else
                                UserName = dr("ADDomainNetBIOS").ToString & "\" & dr("UserName").ToString
                            End If
                            ' The Microsoft.VisualBasic Replace used here compares
                            ' case-sensitively by default, so a token must appear in the script
                            ' with exactly this spelling and case to be filled.
                            PowerShellScript = Replace(PowerShellScript, "[UserName]", Common.EscapeSingleQuotes(UserName))
                            PowerShellScript = Replace(PowerShellScript, "[CurrentPassword]", Common.EscapeSingleQuotes(dr("Password")))
                            PowerShellScript = Replace(PowerShellScript, "[OpenTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OpenTimeout))
                            PowerShellScript = Replace(PowerShellScript, "[OperationTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OperationTimeout))

                            Dim ADFQDN As String = dr("FQDN").ToString()
                            ' When the LDAP column reads exactly "False", port 636 is appended, so
                            ' "dc01.example.local" becomes "dc01.example.local:636"; any other
                            ' value leaves the FQDN without a port.
                            If (dr("LDAP").ToString() = "False") Then
                                ADFQDN = ADFQDN & ":636"
                            End If
                            PowerShellScript = Replace(PowerShellScript, "[FQDN]", Common.EscapeSingleQuotes(ADFQDN))

                            ' Verify the password
                            PowerShellResult = Common.RunPowerShellScript(PowerShellScript)

                            ' Only an exact "success", in any letter case, counts as a pass. For
                            ' Active Directory rows HostID and HostName are always left empty, and
                            ' ScriptResults is empty on success.
                            If PowerShellResult.ToLower() = "success" Then
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "True", "", "", "", dr("AccountType").ToString(), "False")
                            ElseIf PowerShellResult.ToLower().Contains("username or password is incorrect") Then
                                ' Wrong-credential output is a definite failure, so UnknownError
                                ' stays "False".
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "False", PowerShellResult, "", "", dr("AccountType").ToString(), "False")
                            Else
                                ' Any other output, including errors or empty output, is flagged
                                ' with UnknownError "True", and the raw output is kept in
                                ' ScriptResults.
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "False", PowerShellResult, "", "", dr("AccountType").ToString(), "True")
                            End If

                        Else

                            ' Every non-Active Directory account type shares this one token set; a
                            ' token absent from a given script is not found, and Replace leaves
                            ' the text unchanged.
                            PowerShellScript = ValidationScript

                            ' Replace variables in script
                            PowerShellScript = Replace(PowerShellScript, "[PasswordstateBinFolderPath]", PasswordstateBinFolder)
                            PowerShellScript = Replace(PowerShellScript, "[UserName]", Common.EscapeSingleQuotes(dr("UserName").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[CurrentPassword]", Common.EscapeSingleQuotes(dr("Password")))
                            PowerShellScript = Replace(PowerShellScript, "[PrivilegedAccountUserName]", Common.EscapeSingleQuotes(dr("PrivilegedAccountUserName")))
                            PowerShellScript = Replace(PowerShellScript, "[PrivilegedAccountPassword]", Common.EscapeSingleQuotes(dr("PrivilegedAccountPassword")))
                            PowerShellScript = Replace(PowerShellScript, "[EnablePassword]", Common.EscapeSingleQuotes(dr("EnablePassword")))
                            ' KeyType is inserted without EscapeSingleQuotes, unlike the other row
                            ' values.
                            PowerShellScript = Replace(PowerShellScript, "[KeyType]", dr("KeyType"))
                            PowerShellScript = Replace(PowerShellScript, "[PrivilegedAccountPassPhrase]", Common.EscapeSingleQuotes(dr("PassPhrase")))
                            PowerShellScript = Replace(PowerShellScript, "[PrivilegedAccountPrivateKey]", Common.EscapeSingleQuotes(dr("PrivateKey")))
                            PowerShellScript = Replace(PowerShellScript, "[HostName]", Common.EscapeSingleQuotes(dr("HostName").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[SQLInstanceName]", Common.EscapeSingleQuotes(dr("SQLInstanceName").ToString()))
                            ' [ServiceName] is filled from the same SQLInstanceName column as
                            ' [SQLInstanceName].
                            PowerShellScript = Replace(PowerShellScript, "[ServiceName]", Common.EscapeSingleQuotes(dr("SQLInstanceName").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[DatabasePort]", Common.EscapeSingleQuotes(dr("DatabasePortNumber").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[RemoteConnectionPort]", Common.EscapeSingleQuotes(dr("RemoteConnectionPortNumber").ToString()))
                            ' Only when Inbuilt reads "True" is the license-key token filled; for
                            ' other scripts the token text stays in the script as written.
                            If dr("Inbuilt").ToString() = "True" Then
                                PowerShellScript = Replace(PowerShellScript, "[ChilkatLicenseKey]", "CHILKAT_SSH_LICENSE_KEY_PLACEHOLDER")
                            End If
                            PowerShellScript = Replace(PowerShellScript, "[OpenTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OpenTimeout))
                            PowerShellScript = Replace(PowerShellScript, "[OperationTimeout]", Common.EscapeSingleQuotes(GlobalSettings.OperationTimeout))
                            PowerShellScript = Replace(PowerShellScript, "[ODPNETFolder]", Common.EscapeSingleQuotes(GlobalSettings.ODPNETFolder))
                            PowerShellScript = Replace(PowerShellScript, "[Title]", Common.EscapeSingleQuotes(dr("Title").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[URL]", Common.EscapeSingleQuotes(dr("URL").ToString()))

                            ' Each token includes its closing bracket, so "[GenericField1]" cannot
                            ' match inside "[GenericField10]", and the order of these ten lines
                            ' does not matter.
                            PowerShellScript = Replace(PowerShellScript, "[GenericField1]", Common.EscapeSingleQuotes(dr("GenericField1").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField2]", Common.EscapeSingleQuotes(dr("GenericField2").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField3]", Common.EscapeSingleQuotes(dr("GenericField3").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField4]", Common.EscapeSingleQuotes(dr("GenericField4").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField5]", Common.EscapeSingleQuotes(dr("GenericField5").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField6]", Common.EscapeSingleQuotes(dr("GenericField6").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField7]", Common.EscapeSingleQuotes(dr("GenericField7").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField8]", Common.EscapeSingleQuotes(dr("GenericField8").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField9]", Common.EscapeSingleQuotes(dr("GenericField9").ToString()))
                            PowerShellScript = Replace(PowerShellScript, "[GenericField10]", Common.EscapeSingleQuotes(dr("GenericField10").ToString()))

                            ' Verify the password
                            PowerShellResult = Common.RunPowerShellScript(PowerShellScript)

                            ' Unlike the Active Directory branch, a success row keeps the script
                            ' output in ScriptResults and carries HostID and HostName from the API
                            ' row.
                            If PowerShellResult.ToLower() = "success" Then
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "True", PowerShellResult, dr("HostID").ToString(), dr("HostName").ToString(), dr("AccountType").ToString(), "False")
                            ElseIf PowerShellResult.ToLower().Contains("username or password is incorrect") Then
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "False", PowerShellResult, dr("HostID").ToString(), dr("HostName").ToString(), dr("AccountType").ToString(), "False")
                            Else
                                dt_Results.Rows.Add(dr("PasswordID").ToString(), dr("PasswordListID").ToString(), dr("UserName").ToString(), dr("CombinedTreePath").ToString(), "False", PowerShellResult, dr("HostID").ToString(), dr("HostName").ToString(), dr("AccountType").ToString(), "True")
                            End If

                        End If

                    Next

                    Common.AddLogging("Heartbeat", "Finished processing Account Heartbeats for " & NumberOfAccounts.ToString() & " different accounts. Results will now be sent back to the API.")

                End If

                ' We will wait for 1 second, to help make sure the PasswordstateAgent.exe service is running again prior to sending results
                System.Threading.Thread.Sleep(1000)

                Dim ElapsedTime As String = ""
                Dim ts As TimeSpan
                ' For example, a TickCount difference of 3,723,500 ms gives 3723.5 seconds, so
                ' Hours is 1, Minutes is 2, Seconds is 3 and the string is "01:02:03". Hours is
                ' the 0 to 23 component, so whole days are not shown.
                ts = TimeSpan.FromSeconds((Environment.TickCount - startTime) / 1000)
                ElapsedTime = ts.Hours.ToString().PadLeft(2, "0"c) & ":" & ts.Minutes.ToString().PadLeft(2, "0"c) & ":" & ts.Seconds.ToString().PadLeft(2, "0"c)

                ' Send the results back to the API
                If APIAlive() Then

                    ' Reached only when APIAlive returns True; otherwise the results table is
                    ' dropped without being sent or reported. Even an empty result set, from zero
                    ' returned accounts, is posted when the API is alive.
                    Common.AddLogging("Heartbeat", "API Alive and about to send back results.")

                    Dim encryptedData As String = ""
                    ' Reverses the inbound decoding: DataTable to JSON, AES-encrypt, then
                    ' hex-encode. The hex string is then wrapped with ElapsedTime and sent as a
                    ' JSON body.
                    encryptedData = Crypto.ToHexString(Crypto.AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(dt_Results)))

                    Dim AgentData As AgentPostResults = New AgentPostResults()
                    AgentData.EncryptedData = encryptedData
                    AgentData.ElapsedTime = ElapsedTime

                    Dim content As StringContent = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(AgentData), Encoding.UTF8, "application/json")
                    Dim client_results As HttpClient = New HttpClient()
                    client_results.BaseAddress = New System.Uri(GlobalSettings.PasswordstateURL)
                    client_results.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                    ' Posts to the same url used for the GET, through the client created at the
                    ' top of the method, which already carries the APIChecksum header.
                    Dim response_results As HttpResponseMessage = client.PostAsync(url, content).Result
                    ' Any status other than 200 is logged and reported with its reason phrase; the
                    ' results are not resent.
                    If (response_results.StatusCode <> HttpStatusCode.OK) Then
                        Common.AddLogging("Heartbeat", "QueryAccountHeartbeats - Failed Postback = " & response_results.ReasonPhrase.ToString())
                        Common.ReportErrorBackToAPI("QueryAccountHeartbeats - Failed Postback = " & response_results.ReasonPhrase.ToString())
                    End If

                    GlobalSettings.AccountHeartbeatInProgress = False

                    response_results.Dispose()
                    client_results.Dispose()
                End If

                response.Dispose()
                client.Dispose()
                dt_Accounts.Dispose()
                ' dt_ValidationScripts is disposed only here, after the account loop has finished
                ' reading it.
                dt_ValidationScripts.Dispose()

                Common.AddLogging("Heartbeat", "Finished querying for scheduled Account Heartbeats.")
            Else
                ' A non-OK GET ends the run with no accounts checked and nothing posted.
                GlobalSettings.AccountHeartbeatInProgress = False
                Common.AddLogging("Heartbeat", "API Call error for QueryAccountHeartbeats = " & response.StatusCode.ToString() & ", " & response.ReasonPhrase.ToString())
                Common.ReportErrorBackToAPI("API Call error for QueryAccountHeartbeats = " & response.StatusCode.ToString() & ", " & response.ReasonPhrase.ToString())
            End If

            GlobalSettings.AccountHeartbeatInProgress = False

        Catch ex As Exception
            ' Any exception, such as a failed decrypt, malformed JSON or a missing column in a
            ' row, abandons the remaining accounts, and nothing is posted.
            GlobalSettings.AccountHeartbeatInProgress = False

            Common.LogHTTPException("QueryAccountHeartbeats", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Linear search of the cached scripts table that compares ScriptID as text. The first matching
    ''' row's Script is returned, and the empty-string result for no match is what the caller treats
    ''' as a missing script.
    ''' </summary>
    Public Shared Function ReturnValidationScript(dataTable As DataTable, ScriptID As String) As String
        Dim ValidationScriptResults As String = ""

        For Each r As DataRow In dataTable.Rows
            If ScriptID = r("ScriptID").ToString() Then
                ValidationScriptResults = r("Script").ToString()
                Return ValidationScriptResults
            End If
        Next

        Return ValidationScriptResults
    End Function

    ''' <summary>
    ''' Same fetch, decrypt, check, encrypt and post sequence as QueryAccountHeartbeats, but each
    ''' row needs only HostName and RemoteConnectionPortNumber, and the result per host is the text
    ''' "Success" or "Failure".
    ''' </summary>
    Public Shared Sub QueryHostHeartbeats()

        Dim NumberOfHosts As Integer = 0
        Dim DateTimeNow As DateTime = Now()

        ' Data Table to hold the Host Heartbeat Results
        Dim dt_Results As DataTable = New DataTable
        ' HostID is typed Integer, so the string passed to Rows.Add must be numeric.
        dt_Results.Columns.Add("HostID").DataType = GetType(Integer)
        dt_Results.Columns.Add("Results")

        Dim startTime As Integer = 0
        startTime = Environment.TickCount

        Try

            GlobalSettings.HostHeartbeatInProgress = True
            Dim PasswordstateBinFolder As String = GlobalSettings.AgentFolder

            Common.AddLogging("Heartbeat", "Starting querying for scheduled Host Heartbeats.")

            ' Get a list of Hosts that we need to check
            Dim url As String = String.Format("{0}/remoteagentheartbeat/hosts/{1}", GlobalSettings.PasswordstateURL, GlobalSettings.SiteID)
            Dim client As New HttpClient()
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(url).Result
            If response.StatusCode = HttpStatusCode.OK Then
                Dim dt_Hosts As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync().Result)))
                NumberOfHosts = dt_Hosts.Rows.Count()

                ' If Hosts were returned
                If dt_Hosts.Rows.Count > 0 Then

                    Common.AddLogging("Heartbeat", "Started processing Host Heartbeats for " & NumberOfHosts.ToString() & " different hosts.")

                    For Each dr As DataRow In dt_Hosts.Rows

                        ' Ping and HostPortOpen turn connection errors into False, so one
                        ' unreachable host does not stop the loop; a row missing one of these
                        ' columns still throws here.
                        If HostOnline(dr("HostName").ToString(), dr("RemoteConnectionPortNumber").ToString()) = True Then
                            dt_Results.Rows.Add(dr("HostID").ToString(), "Success")
                        Else
                            dt_Results.Rows.Add(dr("HostID").ToString(), "Failure")
                        End If

                    Next

                    Common.AddLogging("Heartbeat", "Finished processing Hosts Heartbeats for " & NumberOfHosts.ToString() & " different hosts. Results will now be sent back to the API.")

                End If

                ' We will wait for 1 second, to help make sure the PasswordstateAgent.exe service is running again prior to sending results
                System.Threading.Thread.Sleep(1000)

                Dim ElapsedTime As String = ""
                Dim ts As TimeSpan
                ' Same elapsed-time formatting as the account run: milliseconds to seconds, then
                ' zero-padded hours, minutes and seconds.
                ts = TimeSpan.FromSeconds((Environment.TickCount - startTime) / 1000)
                ElapsedTime = ts.Hours.ToString().PadLeft(2, "0"c) & ":" & ts.Minutes.ToString().PadLeft(2, "0"c) & ":" & ts.Seconds.ToString().PadLeft(2, "0"c)

                ' Send the results back to the API
                If APIAlive() Then

                    Common.AddLogging("Heartbeat", "API Alive and about to send back results.")

                    Dim encryptedData As String = ""
                    encryptedData = Crypto.ToHexString(Crypto.AES_Encrypt(Newtonsoft.Json.JsonConvert.SerializeObject(dt_Results)))

                    Dim AgentData As AgentPostResults = New AgentPostResults()
                    AgentData.EncryptedData = encryptedData
                    AgentData.ElapsedTime = ElapsedTime

                    Dim content As StringContent = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(AgentData), Encoding.UTF8, "application/json")
                    Dim client_results As HttpClient = New HttpClient()
                    client_results.BaseAddress = New System.Uri(GlobalSettings.PasswordstateURL)
                    client_results.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

                    ' As in the account run, this posts to the GET url through the first client
                    ' and its header.
                    Dim response_results As HttpResponseMessage = client.PostAsync(url, content).Result
                    If (response_results.StatusCode <> HttpStatusCode.OK) Then
                        Common.AddLogging("Heartbeat", "QueryHostHeartbeats - Failed Postback = " & response_results.ReasonPhrase.ToString())
                        Common.ReportErrorBackToAPI("QueryHostHeartbeats - Failed Postback = " & response_results.ReasonPhrase.ToString())
                    End If

                    GlobalSettings.HostHeartbeatInProgress = False

                    response_results.Dispose()
                    client_results.Dispose()
                End If

                response.Dispose()
                client.Dispose()
                dt_Hosts.Dispose()

                Common.AddLogging("Heartbeat", "Finished querying for scheduled Host Heartbeats.")
            Else
                ' A non-OK GET ends the run with no hosts checked and nothing posted.
                GlobalSettings.HostHeartbeatInProgress = False
                Common.AddLogging("Heartbeat", "API Call error for QueryHostHeartbeats = " & response.StatusCode.ToString() & ", " & response.ReasonPhrase.ToString())
                Common.ReportErrorBackToAPI("API Call error for QueryHostHeartbeats = " & response.StatusCode.ToString() & ", " & response.ReasonPhrase.ToString())
            End If

            GlobalSettings.HostHeartbeatInProgress = False

        Catch ex As Exception
            ' Any exception abandons the remaining hosts, and no results are posted.
            GlobalSettings.HostHeartbeatInProgress = False

            Common.LogHTTPException("QueryHostHeartbeats", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Ping is tried first, and a TCP connect to RemoteConnectionPort is attempted only when every
    ''' ping attempt fails. A host that drops pings but accepts connections on that port is
    ''' therefore still reported online.
    ''' </summary>
    Public Shared Function HostOnline(HostName As String, RemoteConnectionPort As String) As Boolean

        Dim retValue As Boolean = Ping(HostName)

        If Not retValue Then
            ' if ping fails, see if we can connect on the connection port
            ' this may be blocked, but at least we know we can also connect to an open port
            If HostPortOpen(HostName, RemoteConnectionPort) = True Then
                retValue = True
            Else
                retValue = False
            End If
        End If

        Return retValue

    End Function


    ''' <summary>
    ''' Makes up to HBPingRequests attempts and returns True if any succeeds. After a success, later
    ''' iterations skip sending but the loop still counts through; with HBPingRequests 3 and success
    ''' on attempt 1, attempts 2 and 3 do nothing. A value of 0 makes no attempt and returns False.
    ''' </summary>
    Public Shared Function Ping(ip As String) As Boolean

        Dim retValue As Boolean = False
        Dim loopCount As Integer = 0

        ' Retry the ping a total of X number of times.
        While (loopCount < CDbl(GlobalSettings.HBPingRequests))

            Try

                ' This guard stops further pings once one has succeeded, so a later failure cannot
                ' overwrite a True result.
                If Not retValue Then

                    Using pingSender As New System.Net.NetworkInformation.Ping()
                        Dim buffer As Byte() = New Byte(CInt(GlobalSettings.PingPacketSize)) {}

                        ' HBPingTimeout is the per-attempt wait in milliseconds passed to
                        ' Ping.Send.
                        Dim reply As System.Net.NetworkInformation.PingReply = pingSender.Send(ip, CInt(GlobalSettings.HBPingTimeout), buffer, New System.Net.NetworkInformation.PingOptions(600, False))

                        If Not reply Is Nothing Then
                            Select Case (reply.Status)

                                ' Reply Successful
                                Case System.Net.NetworkInformation.IPStatus.Success
                                    retValue = True

                                ' Reply Timed Out
                                Case System.Net.NetworkInformation.IPStatus.TimedOut
                                    ' A timeout is treated the same as every other non-success
                                    ' status.
                                    retValue = False

                                ' All other reply issues
                                Case Else
                                    retValue = False
                            End Select
                        Else
                            retValue = False
                        End If
                    End Using


                End If

            Catch ex As Exception
                ' An exception, such as an unresolvable host name, counts as a failed attempt, and
                ' the loop moves on to the next try.
                retValue = False
            End Try

            loopCount += 1

        End While

        Return retValue

    End Function

    ''' <summary>
    ''' Opens a TCP connection and waits at most HBOpenPortTimeout milliseconds. An empty or
    ''' non-numeric port fails CInt and is caught, giving False, as does a refused connection.
    ''' </summary>
    Public Shared Function HostPortOpen(HostName As String, RemoteConnectionPort As String) As Boolean

        Dim retValue As Boolean = False

        Try

            Using tcpClient As System.Net.Sockets.TcpClient = New System.Net.Sockets.TcpClient
                ' BeginConnect returns at once; its wait handle is signalled when the attempt
                ' completes, whether it connected or failed.
                Dim result = tcpClient.BeginConnect(HostName, CInt(RemoteConnectionPort), Nothing, Nothing)
                Dim success = result.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(CDbl(GlobalSettings.HBOpenPortTimeout)))

                ' On timeout, the pending connect is not ended here; closing the client at the end
                ' of the Using abandons it.
                If Not success Then
                    retValue = False
                Else
                    ' A refused connection also signals the handle, so EndConnect is needed here
                    ' to raise that failure as an exception; the exception is caught below, giving
                    ' False instead of True.
                    tcpClient.EndConnect(result)
                    retValue = True
                End If
            End Using

        Catch ex As Exception
            retValue = False
        End Try

        Return retValue

    End Function

End Class
End Namespace
