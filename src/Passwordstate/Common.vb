' Shared helpers for the agent: daily log files, reads of the local SQLite database into
' DataTables, matching operating-system strings, running PowerShell scripts and sending errors to
' the remote API. Each database method opens its own connection to the file under
' GlobalSettings.AgentFolder\App_Data, so GlobalSettings must be filled in before any of them is
' called. The lookup helpers (QueryAccountTypeIDByAccountType, ReturnOSMatch, ReturnHostType) scan
' a DataTable that the caller has already fetched with QueryInbuiltAccountTypes or
' QueryWindowsLinuxOperatingSystems. HTTP failures reach LogHTTPException, which writes them
' through AddLogging and, for unrecognised errors, also sends them through ReportErrorBackToAPI.
Imports System.Net.Http
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports System.Text
Imports Microsoft.Win32
Imports System.Management.Automation

Namespace Passwordstate
''' <summary>
''' Holds only Shared members and keeps no state of its own; anything shared between calls is kept
''' in GlobalSettings or in the SQLite file.
''' </summary>
Public Class Common

    ''' <summary>
    ''' Appends one timestamped line to a file chosen by log type and day. The StreamWriter opens in
    ''' append mode, so the file is created on first use and added to after that. Exceptions are
    ''' caught here and never reach the caller.
    ''' </summary>
    Public Shared Sub AddLogging(LogFileType As String, Message As String)
        Try
            ' Adding the date means each log type gets a new file every calendar day. For example,
            ' type "General" writes to General_yyyyMMdd.log for today's date, and a new file
            ' starts after local midnight.
            Dim LogFileName As String = LogFileType & "_" & Date.Now.ToString("yyyyMMdd") & ".log"

            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(GlobalSettings.AgentFolder & "\logs\" & LogFileName, True)
                ' The timestamp is Now() turned into a string, so its format follows the current
                ' culture's default date and time format.
                sw.WriteLine(Now() & " - " & Message)
            End Using

        Catch ex As Exception
            ' A failure to write the General log itself is not logged again: the same write would
            ' fail the same way and recurse without end.
            If LogFileType <> "General" Then AddLogging("General", "An error has occurred executing the call 'WriteLogFile' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Tests whether the time of day falls inside a window of whole hours, with the start included
    ''' and the end excluded. A window whose start is later than its end wraps past midnight.
    ''' </summary>
    Public Shared Function CheckTimeRange(CurrentDateTime As DateTime, StartTime As Integer, EndTime As Integer) As Boolean
        Dim start As TimeSpan = New TimeSpan(StartTime, 0, 0)
        Dim [end] As TimeSpan = New TimeSpan(EndTime, 0, 0)
        Dim ret As Boolean

        ' Wrapping case, example start 22 and end 6: 23:30 passes the ">= 22" test, 05:59 passes
        ' the "< 6" test and 06:00 fails both, so the result is true, true, false.
        If start > [end] Then
            ret = (CurrentDateTime.TimeOfDay >= start OrElse CurrentDateTime.TimeOfDay < [end])
        Else
            ' Normal case, example start 9 and end 17: 16:59 is inside and 17:00 is outside. If
            ' start equals end, no time can be both >= start and < start, so the window is empty
            ' and the result is always false.
            ret = (CurrentDateTime.TimeOfDay >= start AndAlso CurrentDateTime.TimeOfDay < [end])
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Logs a failed HTTP call, choosing the message by searching the lowercased text of the whole
    ''' exception. ex.ToString includes the text of inner exceptions, so a wrapped name-resolution
    ''' or connection failure still matches.
    ''' </summary>
    Public Shared Sub LogHTTPException(PassedMethod As String, ex As Exception, ResetGlobalVariables As Boolean)
        ' When asked to, clears AgentPollInProgress and OkayToProccess before logging, so both
        ' flags are false after the failure whichever call raised it.
        If ResetGlobalVariables = True Then
            GlobalSettings.AgentPollInProgress = False
            GlobalSettings.OkayToProccess = False
        End If

        ' Name-resolution and connection failures are logged locally with a short message and no
        ' stack trace. Only the last branch also sends the error to the API.
        If ex.ToString.ToLower.Contains("could not be resolved") Then
            Passwordstate.Common.AddLogging("General", "An error has occurred executing the call '" & PassedMethod & "' - the Passwordstate URL could not be resolved.")
        ElseIf ex.ToString.ToLower.Contains("unable to connect to the remote server") Then
            Passwordstate.Common.AddLogging("General", "An error has occurred executing the call '" & PassedMethod & "' - the Passwordstate API did not respond in a timely fashion.")
        Else
            Passwordstate.Common.AddLogging("General", "An error has occurred executing the call '" & PassedMethod & "'. Error=" & ex.Message & "&stacktrace=" & ex.ToString)
            ' ReportErrorBackToAPI has no Try of its own, so an exception raised while sending the
            ' report reaches the caller of LogHTTPException.
            ReportErrorBackToAPI("An error has occurred executing the call '" & PassedMethod & "'. Error = " & ex.Message & "&stacktrace=" & ex.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Sends an error message to the API. The text is encrypted with Crypto.AES_Encrypt,
    ''' hex-encoded, put in AgentPostResults.EncryptedData, turned into JSON and POSTed to
    ''' "&lt;URL&gt;/remoteagenterror/&lt;SiteID&gt;" with the APIChecksum header.
    ''' </summary>
    Public Shared Sub ReportErrorBackToAPI(ErrorMessage As String)
        Dim url As String = GlobalSettings.PasswordstateURL & "/remoteagenterror/" & GlobalSettings.SiteID
        Dim EncryptedAgentError As String = Crypto.ToHexString(Crypto.AES_Encrypt(ErrorMessage))

        Dim AgentPostResults As AgentPostResults = New AgentPostResults
        AgentPostResults.EncryptedData = EncryptedAgentError

        Dim sc As StringContent = New StringContent(JsonConvert.SerializeObject(AgentPostResults), System.Text.Encoding.UTF8, "application/json")

        ' A new HttpClient is made for each report and disposed when the Using block ends.
        Using myHttpClient As HttpClient = New HttpClient()
            myHttpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            ' .Result blocks the calling thread until the POST completes. This method does nothing
            ' further with the response.
            Dim response = myHttpClient.PostAsync(url, sc).Result
        End Using
    End Sub

    ''' <summary>
    ''' Returns the OU rows stored for one discovery job. ADOU and RecurseChildOUs are both added as
    ''' strings, and if nothing matches the table comes back with its columns but no rows.
    ''' </summary>
    Public Shared Function QueryDiscoveryOUs(DiscoveryJobID As String) As DataTable
        Dim sqlCmd As String = ""

        Dim DiscoveryOUs As DataTable = New DataTable

        DiscoveryOUs.Columns.Add("ADOU")
        DiscoveryOUs.Columns.Add("RecurseChildOUs")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            ' DiscoveryOUs
            sqlCmd = "SELECT ADOU, RecurseChildOUs "
            sqlCmd = sqlCmd & "FROM [DiscoveryOUs] "
            ' The single ? placeholder is bound by position to the one parameter added below, so
            ' the parameter's name plays no part in matching.
            sqlCmd = sqlCmd & "WHERE (DiscoveryJobID = ?)"
            Dim db_command_DiscoveryOUs As New SQLiteCommand(sqlCmd, db)
            db_command_DiscoveryOUs.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Dim db_reader_DiscoveryOUs As SQLiteDataReader = db_command_DiscoveryOUs.ExecuteReader()

            If db_reader_DiscoveryOUs.HasRows Then
                While db_reader_DiscoveryOUs.Read()
                    DiscoveryOUs.Rows.Add(db_reader_DiscoveryOUs("ADOU").ToString, db_reader_DiscoveryOUs("RecurseChildOUs").ToString)
                End While
            End If
            db_reader_DiscoveryOUs.Dispose()
            db_command_DiscoveryOUs.Dispose()

            db.Dispose()
        End Using

        Return DiscoveryOUs
    End Function

    ''' <summary>
    ''' Reads every row of AccountTypes with no filter. The result is the table that
    ''' QueryAccountTypeIDByAccountType expects to receive.
    ''' </summary>
    Public Shared Function QueryInbuiltAccountTypes() As DataTable
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim AccountTypes As DataTable = New DataTable

        ' The columns are added without a type, so they are String columns and the values read
        ' from the database are stored converted to strings.
        AccountTypes.Columns.Add("AccountTypeID")
        AccountTypes.Columns.Add("AccountType")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT AccountTypeID, AccountType "
            sqlCmd = sqlCmd & "FROM [AccountTypes] "

            Dim db_command As New SQLiteCommand(sqlCmd, db)
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    AccountTypes.Rows.Add(db_reader("AccountTypeID"), db_reader("AccountType"))
                End While
                db_reader.Dispose()
                db_command.Dispose()
            End If
        End Using

        Return AccountTypes
    End Function

    ''' <summary>
    ''' Returns the ScriptName of the Scripts row with the given ScriptID. It returns "" when there
    ''' is no such row, and if several rows match, the last one read wins because each read
    ''' overwrites the variable.
    ''' </summary>
    Public Shared Function QueryPasswordResetScriptName(ScriptID As String) As String
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim ScriptName As String = ""

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT ScriptName "
            sqlCmd = sqlCmd & "FROM [Scripts] "
            sqlCmd = sqlCmd & "WHERE (ScriptID = ?) "

            Dim db_command As New SQLiteCommand(sqlCmd, db)
            db_command.Parameters.AddWithValue("ScriptID", ScriptID)
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    ScriptName = db_reader("ScriptName").ToString
                End While
                db_reader.Dispose()
                db_command.Dispose()
            End If
        End Using

        Return ScriptName
    End Function

    ''' <summary>
    ''' Returns the Script text from DiscoveryScripts for the given name. Like
    ''' QueryPasswordResetScriptName, it returns "" when there is no match and the last row read
    ''' when there are several.
    ''' </summary>
    Public Shared Function QueryDiscoveryJobScript(ScriptName As String) As String
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim Script As String = ""

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT Script "
            sqlCmd = sqlCmd & "FROM [DiscoveryScripts] "
            sqlCmd = sqlCmd & "WHERE (ScriptName = ?) "

            Dim db_command As New SQLiteCommand(sqlCmd, db)
            db_command.Parameters.AddWithValue("ScriptName", ScriptName)
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    Script = db_reader("Script").ToString()
                End While
                db_reader.Dispose()
                db_command.Dispose()
            End If
        End Using

        Return Script
    End Function

    ''' <summary>
    ''' Does a linear scan of a table shaped like QueryInbuiltAccountTypes' result. It returns the
    ''' AccountTypeID of the first row whose AccountType equals the argument, or "" if no row does.
    ''' </summary>
    Public Shared Function QueryAccountTypeIDByAccountType(dataTable As DataTable, AccountType As String) As String
        Dim AccountTypeID As String = ""

        For Each row As DataRow In dataTable.Rows
            If AccountType = row("AccountType").ToString Then
                AccountTypeID = row("AccountTypeID").ToString
                Return AccountTypeID
            End If
        Next

        Return AccountTypeID
    End Function

    ''' <summary>
    ''' Builds the host list for a job in SQL, one step at a time: the include filters, then the
    ''' exclude filters, then an OR list of allowed operating systems, then an optional
    ''' database-server filter, then sorting by HostName. Every user value is bound as a parameter
    ''' and is never put into the SQL text.
    ''' </summary>
    Public Shared Function QueryHostsToProcess(IncHostName As String, IncTagName As String, ExcHostName As String, ExcTagName As String, OperatingSystems As String, JobType As String) As DataTable
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        ' Retrieve a list of the selected 'Windows' Hosts in our SQLite database
        Dim WindowsHosts As DataTable = New DataTable
        ' HostID is typed Integer, so QueryValueExistsInDataTable takes its numeric path for this
        ' column.
        WindowsHosts.Columns.Add("HostID").DataType = GetType(Integer)
        WindowsHosts.Columns.Add("HostName")
        WindowsHosts.Columns.Add("OperatingSystem")
        WindowsHosts.Columns.Add("DatabasePortNumber")
        WindowsHosts.Columns.Add("SQLInstanceName")
        WindowsHosts.Columns.Add("RemoteConnectionPortNumber")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            ' Create a base sql command 
            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [Hosts] "
            ' The condition HostID <> 0 gives the query a base WHERE, so each later fragment can
            ' simply start with AND.
            sqlCmd = sqlCmd & "WHERE (HostID <> 0) "

            ' Build on the SQL command 'Where' clause, for the criteria in the Include Host/Tag fields
            If IncHostName <> "" Or IncTagName <> "" Then
                If IncHostName <> "" And IncTagName = "" Then
                    ' SQLite's || joins % to both sides of the parameter, so the value matches
                    ' anywhere in the host name. Any % or _ typed in the value also act as
                    ' wildcards.
                    sqlCmd = sqlCmd & " AND (Hosts.HostName LIKE '%' || @IncHostName || '%') "
                End If
                If IncHostName = "" And IncTagName <> "" Then
                    sqlCmd = sqlCmd & " AND (Hosts.Tag LIKE '%' || @IncTagName || '%') "
                End If
                If IncHostName <> "" And IncTagName <> "" Then
                    ' When both include values are given, a host is kept if it matches either one
                    ' of them.
                    sqlCmd = sqlCmd & " AND ((Hosts.HostName LIKE '%' || @IncHostName || '%') OR (Hosts.Tag LIKE '%' || @IncTagName || '%')) "
                End If
            End If

            ' Build on the SQL command 'Where' clause, for the criteria in the Exclude Host/Tag fields
            If ExcHostName <> "" Or ExcTagName <> "" Then
                If ExcHostName <> "" And ExcTagName = "" Then
                    sqlCmd = sqlCmd & " AND (Hosts.HostName NOT LIKE '%' || @ExcHostName || '%') "
                End If
                If ExcHostName = "" And ExcTagName <> "" Then
                    ' The IS NULL test is needed because NOT LIKE against a NULL Tag gives NULL,
                    ' which WHERE treats as false. Without it, every untagged host would be
                    ' excluded.
                    sqlCmd = sqlCmd & " AND ((Hosts.Tag NOT LIKE '%' || @ExcTagName || '%') OR (Hosts.Tag IS NULL)) "
                End If
                If ExcHostName <> "" And ExcTagName <> "" Then
                    ' When both exclude values are given, a host is kept only if its name does not
                    ' match and its tag does not match (or the tag is NULL).
                    sqlCmd = sqlCmd & " AND ((Hosts.HostName NOT LIKE '%' || @ExcHostName || '%') AND ((Hosts.Tag NOT LIKE '%' || @ExcTagName || '%') OR (Hosts.Tag IS NULL))) "
                End If
            End If

            sqlCmd = sqlCmd & " AND ("
            ' The operating systems arrive as one colon-separated string, and each entry gets its
            ' own numbered parameter. An empty string still splits into one empty entry, so the
            ' clause then requires OperatingSystem = ''.
            Dim arrOperatingSystems() As String = OperatingSystems.Split(":")
            For i = 0 To arrOperatingSystems.Count - 1
                sqlCmd = sqlCmd & "(Hosts.OperatingSystem = @OperatingSystem" & i & ") OR "
            Next
            ' Trims the trailing "OR " from the list. For example, "A:B" builds "(...=
            ' @OperatingSystem0) OR (...= @OperatingSystem1) OR "; removing the last 3 characters
            ' leaves "...) " before the closing parenthesis is added.
            sqlCmd = sqlCmd.Substring(0, sqlCmd.Length - 3)
            sqlCmd = sqlCmd & ") "

            ' If we are Processing Database Accounts, only return hosts that have a database server instance running
            Select Case JobType
                Case "MariaDB Database Accounts"
                    sqlCmd = sqlCmd & "AND (Hosts.DatabaseServerType = 'MariaDB') "
                Case "MS SQL Database Accounts"
                    sqlCmd = sqlCmd & "AND (Hosts.DatabaseServerType = 'SQL Server') "
                Case "MySQL Database Accounts"
                    sqlCmd = sqlCmd & "AND (Hosts.DatabaseServerType = 'MySQL') "
                Case "Oracle Database Accounts"
                    sqlCmd = sqlCmd & "AND (Hosts.DatabaseServerType = 'Oracle') "
                Case "PostgreSQL Database Accounts"
                    sqlCmd = sqlCmd & "AND (Hosts.DatabaseServerType = 'PostgreSQL') "
            End Select

            sqlCmd = sqlCmd & "ORDER BY Hosts.HostName"

            ' Execute the SQL command and add the results to our datatable
            Dim db_command As New SQLiteCommand(sqlCmd, db)
            ' All four filter parameters are added every time, whether or not the SQL built above
            ' refers to them.
            db_command.Parameters.AddWithValue("@IncHostName", IncHostName)
            db_command.Parameters.AddWithValue("@IncTagName", IncTagName)
            db_command.Parameters.AddWithValue("@ExcHostName", ExcHostName)
            db_command.Parameters.AddWithValue("@ExcTagName", ExcTagName)
            For i = 0 To arrOperatingSystems.Count - 1
                db_command.Parameters.AddWithValue("@OperatingSystem" & i, arrOperatingSystems(i))
            Next
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    ' Text columns are stored with ToString, so a NULL from the database becomes
                    ' "" because of DBNull's ToString.
                    WindowsHosts.Rows.Add(db_reader("HostID"), db_reader("HostName").ToString, db_reader("OperatingSystem").ToString, db_reader("DatabasePortNumber").ToString, db_reader("SQLInstanceName").ToString, db_reader("RemoteConnectionPortNumber").ToString)
                End While
            End If
        End Using

        Return WindowsHosts
    End Function

    ''' <summary>
    ''' Looks up a ValidationScripts ID by name. The Inbuilt flag decides whether inbuilt (1) or
    ''' custom (0) rows are searched. It returns 0 when nothing matches and the last row's ID when
    ''' several do.
    ''' </summary>
    Public Shared Function GetValidationScriptID(ScriptName As String, Inbuilt As Boolean) As Integer
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim ScriptID As Integer = 0

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT ScriptID "
            sqlCmd = sqlCmd & "FROM [ValidationScripts] "
            If Inbuilt = True Then
                sqlCmd = sqlCmd & "WHERE (ScriptName = ?) AND (Inbuilt = 1)"
            Else
                sqlCmd = sqlCmd & "WHERE (ScriptName = ?) AND (Inbuilt = 0)"
            End If

            Dim db_command As New SQLiteCommand(sqlCmd, db)
            db_command.Parameters.AddWithValue("ScriptName", ScriptName)
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    ' SQLite returns integer columns as Int64, and CType narrows the value to
                    ' Integer.
                    ScriptID = CType(db_reader("ScriptID"), Integer)
                End While
            End If
        End Using

        Return ScriptID
    End Function

    ''' <summary>
    ''' Does the same lookup as GetValidationScriptID, but against the Scripts table.
    ''' </summary>
    Public Shared Function GetScriptID(ScriptName As String, Inbuilt As Boolean) As Integer
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim ScriptID As Integer = 0

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT ScriptID "
            sqlCmd = sqlCmd & "FROM [Scripts] "
            If Inbuilt = True Then
                sqlCmd = sqlCmd & "WHERE (ScriptName = ?) AND (Inbuilt = 1)"
            Else
                sqlCmd = sqlCmd & "WHERE (ScriptName = ?) AND (Inbuilt = 0)"
            End If

            Dim db_command As New SQLiteCommand(sqlCmd, db)
            db_command.Parameters.AddWithValue("ScriptName", ScriptName)
            db_reader = db_command.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    ScriptID = CType(db_reader("ScriptID"), Integer)
                End While
            End If
        End Using

        Return ScriptID
    End Function

    ''' <summary>
    ''' Copies every HostDiscoveryResults row into a DataTable of five string columns. NULL values
    ''' become "".
    ''' </summary>
    Public Shared Function QueryHostDiscoveryResults() As DataTable
        Dim sqlCmd As String = ""

        Dim HostsDiscoveryResults As DataTable = New DataTable

        HostsDiscoveryResults.Columns.Add("HostName")
        HostsDiscoveryResults.Columns.Add("OperatingSystem")
        HostsDiscoveryResults.Columns.Add("Tag")
        HostsDiscoveryResults.Columns.Add("HostType")
        HostsDiscoveryResults.Columns.Add("Status")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [HostDiscoveryResults] "

            Dim db_command_HostDiscoveryResults As New SQLiteCommand(sqlCmd, db)
            Dim db_reader_HostDiscoveryResults As SQLiteDataReader = db_command_HostDiscoveryResults.ExecuteReader()

            If db_reader_HostDiscoveryResults.HasRows Then
                While db_reader_HostDiscoveryResults.Read()
                    HostsDiscoveryResults.Rows.Add(db_reader_HostDiscoveryResults("HostName").ToString, db_reader_HostDiscoveryResults("OperatingSystem").ToString, db_reader_HostDiscoveryResults("Tag").ToString, db_reader_HostDiscoveryResults("HostType").ToString, db_reader_HostDiscoveryResults("Status").ToString)
                End While
            End If
            db_reader_HostDiscoveryResults.Dispose()
            db_command_HostDiscoveryResults.Dispose()

            db.Dispose()
        End Using

        Return HostsDiscoveryResults
    End Function

    ''' <summary>
    ''' Copies every AccountDiscoveryResults row, with all eight columns, into String columns.
    ''' HostID and AccountTypeID are therefore strings here, not numbers.
    ''' </summary>
    Public Shared Function QueryAccountDiscoveryResults() As DataTable
        Dim sqlCmd As String = ""

        Dim AccountDiscoveryResults As DataTable = New DataTable

        AccountDiscoveryResults.Columns.Add("HostID")
        AccountDiscoveryResults.Columns.Add("HostName")
        AccountDiscoveryResults.Columns.Add("OperatingSystem")
        AccountDiscoveryResults.Columns.Add("UserName")
        AccountDiscoveryResults.Columns.Add("NewTitle")
        AccountDiscoveryResults.Columns.Add("AccountTypeID")
        AccountDiscoveryResults.Columns.Add("NewDescription")
        AccountDiscoveryResults.Columns.Add("Results")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [AccountDiscoveryResults] "

            Dim db_command_AccountDiscoveryResults As New SQLiteCommand(sqlCmd, db)
            Dim db_reader_AccountDiscoveryResults As SQLiteDataReader = db_command_AccountDiscoveryResults.ExecuteReader()

            If db_reader_AccountDiscoveryResults.HasRows Then
                While db_reader_AccountDiscoveryResults.Read()
                    AccountDiscoveryResults.Rows.Add(db_reader_AccountDiscoveryResults("HostID").ToString, db_reader_AccountDiscoveryResults("HostName").ToString, db_reader_AccountDiscoveryResults("OperatingSystem").ToString, db_reader_AccountDiscoveryResults("UserName").ToString, db_reader_AccountDiscoveryResults("NewTitle").ToString, db_reader_AccountDiscoveryResults("AccountTypeID").ToString, db_reader_AccountDiscoveryResults("NewDescription").ToString, db_reader_AccountDiscoveryResults("Results").ToString)
                End While
            End If
            db_reader_AccountDiscoveryResults.Dispose()
            db_command_AccountDiscoveryResults.Dispose()

            db.Dispose()
        End Using

        Return AccountDiscoveryResults
    End Function

    ''' <summary>
    ''' Copies every ResetResults row. ResetTaskQueueID is read as a string and then converted back
    ''' to Integer by its column type, so a non-numeric value would make Rows.Add throw.
    ''' </summary>
    Public Shared Function QueryResetResults() As DataTable
        Dim sqlCmd As String = ""

        Dim ResetResults As DataTable = New DataTable

        ResetResults.Columns.Add("ResetTaskQueueID").DataType = GetType(Integer)
        ResetResults.Columns.Add("ExecutionTime")
        ResetResults.Columns.Add("Outcome")
        ResetResults.Columns.Add("ScriptName")
        ResetResults.Columns.Add("ScriptResults")
        ResetResults.Columns.Add("HostID")
        ResetResults.Columns.Add("HostName")
        ResetResults.Columns.Add("TaskID")
        ResetResults.Columns.Add("Dependency")
        ResetResults.Columns.Add("DependencyType")
        ResetResults.Columns.Add("DependencyName")
        ResetResults.Columns.Add("DependencyCount")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [ResetResults] "

            Dim db_command_ResetResults As New SQLiteCommand(sqlCmd, db)
            Dim db_reader_ResetResults As SQLiteDataReader = db_command_ResetResults.ExecuteReader()

            If db_reader_ResetResults.HasRows Then
                While db_reader_ResetResults.Read()
                    ResetResults.Rows.Add(db_reader_ResetResults("ResetTaskQueueID").ToString, db_reader_ResetResults("ExecutionTime").ToString, db_reader_ResetResults("Outcome").ToString, db_reader_ResetResults("ScriptName").ToString, db_reader_ResetResults("ScriptResults").ToString, db_reader_ResetResults("HostID").ToString, db_reader_ResetResults("HostName").ToString, db_reader_ResetResults("TaskID").ToString, db_reader_ResetResults("Dependency").ToString, db_reader_ResetResults("DependencyType").ToString, db_reader_ResetResults("DependencyName").ToString, db_reader_ResetResults("DependencyCount").ToString)
                End While
            End If
            db_reader_ResetResults.Dispose()
            db_command_ResetResults.Dispose()

            db.Dispose()
        End Using

        Return ResetResults
    End Function

    ''' <summary>
    ''' Copies every ValidationScripts row, converting ScriptID and Inbuilt to strings. Code that
    ''' uses this table must compare against "1" and "0" as text, not as numbers.
    ''' </summary>
    Public Shared Function QueryValidationScripts() As DataTable
        Dim sqlCmd As String = ""

        Dim ValidationScripts As DataTable = New DataTable

        ValidationScripts.Columns.Add("ScriptID")
        ValidationScripts.Columns.Add("Script")
        ValidationScripts.Columns.Add("Inbuilt")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [ValidationScripts] "

            Dim db_command_ValidationScripts As New SQLiteCommand(sqlCmd, db)
            Dim db_reader_ValidationScripts As SQLiteDataReader = db_command_ValidationScripts.ExecuteReader()

            If db_reader_ValidationScripts.HasRows Then
                While db_reader_ValidationScripts.Read()
                    ValidationScripts.Rows.Add(db_reader_ValidationScripts("ScriptID").ToString, db_reader_ValidationScripts("Script").ToString, db_reader_ValidationScripts("Inbuilt").ToString)
                End While
            End If
            db_reader_ValidationScripts.Dispose()
            db_command_ValidationScripts.Dispose()

            db.Dispose()
        End Using

        Return ValidationScripts
    End Function

    ''' <summary>
    ''' Copies every DependencyDiscoveryResults row into twelve String columns. Column order in
    ''' Rows.Add must match the order the columns were added above.
    ''' </summary>
    Public Shared Function QueryDependencyDiscoveryResults() As DataTable
        Dim sqlCmd As String = ""

        Dim DependencyDiscoveryResults As DataTable = New DataTable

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

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT * "
            sqlCmd = sqlCmd & "FROM [DependencyDiscoveryResults] "

            Dim db_command_DependencyDiscoveryResults As New SQLiteCommand(sqlCmd, db)
            Dim db_reader_DependencyDiscoveryResults As SQLiteDataReader = db_command_DependencyDiscoveryResults.ExecuteReader()

            If db_reader_DependencyDiscoveryResults.HasRows Then
                While db_reader_DependencyDiscoveryResults.Read()
                    DependencyDiscoveryResults.Rows.Add(db_reader_DependencyDiscoveryResults("HostID").ToString, db_reader_DependencyDiscoveryResults("HostName").ToString, db_reader_DependencyDiscoveryResults("OperatingSystem").ToString, db_reader_DependencyDiscoveryResults("UserName").ToString, db_reader_DependencyDiscoveryResults("NewTitle").ToString, db_reader_DependencyDiscoveryResults("NewDescription").ToString, db_reader_DependencyDiscoveryResults("AccountType").ToString, db_reader_DependencyDiscoveryResults("AccountTypeID").ToString, db_reader_DependencyDiscoveryResults("ValidationScriptID").ToString, db_reader_DependencyDiscoveryResults("DependencyType").ToString, db_reader_DependencyDiscoveryResults("DependencyName").ToString, db_reader_DependencyDiscoveryResults("Results").ToString)
                End While
            End If
            db_reader_DependencyDiscoveryResults.Dispose()
            db_command_DependencyDiscoveryResults.Dispose()

            db.Dispose()
        End Using

        Return DependencyDiscoveryResults
    End Function

    ''' <summary>
    ''' Marks that an agent upgrade is needed by making sure Agent_Upgrade_Required.log exists in
    ''' the logs folder. Nothing is written to it, so only the file's presence counts, and an
    ''' existing file is left as it is.
    ''' </summary>
    Public Shared Sub SetUpgradeRequired()

        Try
            Dim LogFileName As String = "Agent_Upgrade_Required.log"

            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(GlobalSettings.AgentFolder & "\logs\" & LogFileName, True)
            End Using

        Catch ex As Exception
            AddLogging("General", "An error has occurred executing the call 'SetUpgradeRequired' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The SQL has no WHERE clause, so every row in Hosts is returned, with HostID and the other
    ''' values stored as strings.
    ''' </summary>
    Public Shared Function QueryExistingHosts(DiscoveryJobID As Integer) As DataTable
        Dim sqlCmd As String = ""

        Dim ExistingHosts As DataTable = New DataTable

        ExistingHosts.Columns.Add("HostID")
        ExistingHosts.Columns.Add("HostName")
        ExistingHosts.Columns.Add("OperatingSystem")
        ExistingHosts.Columns.Add("Tag")
        ExistingHosts.Columns.Add("DiscoveryJobID")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            sqlCmd = "SELECT HostID, HostName, OperatingSystem, Tag, DiscoveryJobID "
            sqlCmd = sqlCmd & "FROM [Hosts] "

            Dim db_command_Hosts As New SQLiteCommand(sqlCmd, db)
            db_command_Hosts.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Dim db_reader_Hosts As SQLiteDataReader = db_command_Hosts.ExecuteReader()

            If db_reader_Hosts.HasRows Then
                While db_reader_Hosts.Read()
                    ExistingHosts.Rows.Add(db_reader_Hosts("HostID"), db_reader_Hosts("HostName").ToString, db_reader_Hosts("OperatingSystem").ToString, db_reader_Hosts("Tag").ToString, db_reader_Hosts("DiscoveryJobID").ToString)
                End While
                db_reader_Hosts.Dispose()
                db_command_Hosts.Dispose()
            End If
        End Using

        ' AcceptChanges marks every loaded row as Unchanged. Afterwards, RowState and GetChanges
        ' show only the edits the caller makes later.
        ExistingHosts.AcceptChanges()

        Return ExistingHosts
    End Function

    ''' <summary>
    ''' Loads the operating systems whose host type is Windows, Linux or Unix, each with its
    ''' HostType name and ADAttribute. ReturnOSMatch and ReturnHostType use this table as their
    ''' lookup data.
    ''' </summary>
    Public Shared Function QueryWindowsLinuxOperatingSystems() As DataTable
        Dim sqlCmd As String = ""
        Dim db_reader As SQLiteDataReader

        Dim OperatingSystems As DataTable = New DataTable

        OperatingSystems.Columns.Add("OperatingSystemID").DataType = GetType(Integer)
        OperatingSystems.Columns.Add("OperatingSystem")
        OperatingSystems.Columns.Add("HostTypeID").DataType = GetType(Integer)
        OperatingSystems.Columns.Add("HostType")
        OperatingSystems.Columns.Add("ADAttribute")

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            db.Open()

            ' QueryOperatingSystems
            sqlCmd = "SELECT OperatingSystems.*, HostTypes.HostType "
            sqlCmd = sqlCmd & "FROM [OperatingSystems] "
            sqlCmd = sqlCmd & "INNER JOIN [HostTypes] ON HostTypes.HostTypeID = OperatingSystems.HostTypeID "
            ' Rows fail the ADAttribute <> '' test when the value is empty or NULL, so no row with
            ' a blank ADAttribute can reach ReturnOSMatch, where an empty pattern would match
            ' every string.
            sqlCmd = sqlCmd & "WHERE OperatingSystems.HostTypeID IN (SELECT HostTypeID FROM [HostTypes] WHERE (HostType = 'Windows' OR HostType = 'Linux' OR HostType = 'Unix') AND (ADAttribute <> '')) "
            ' Sorting by OperatingSystem fixes the scan order, which matters because ReturnOSMatch
            ' returns the first row that matches.
            sqlCmd = sqlCmd & "ORDER BY OperatingSystem"
            Dim db_command_OperatingSystems As New SQLiteCommand(sqlCmd, db)
            db_reader = db_command_OperatingSystems.ExecuteReader()

            If db_reader.HasRows Then
                While db_reader.Read()
                    OperatingSystems.Rows.Add(db_reader("OperatingSystemID"), db_reader("OperatingSystem"), db_reader("HostTypeID"), db_reader("HostType"), db_reader("ADAttribute"))
                End While
                db_reader.Dispose()
                db_command_OperatingSystems.Dispose()
            End If

        End Using

        Return OperatingSystems
    End Function

    ''' <summary>
    ''' Copies AgentUpgradeBuildNo from SystemSettings into GlobalSettings. With several rows the
    ''' last one wins, and with no rows the global value keeps whatever it held before. Errors are
    ''' only logged.
    ''' </summary>
    Public Shared Sub QuerySystemSettings()
        Dim sqlCmd As String = ""

        Try
            Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
                db.Open()

                sqlCmd = "SELECT * "
                sqlCmd = sqlCmd & "FROM [SystemSettings]"

                Dim db_command As New SQLiteCommand(sqlCmd, db)
                Dim db_reader As SQLiteDataReader = db_command.ExecuteReader()

                If db_reader.HasRows Then
                    While db_reader.Read()
                        GlobalSettings.AgentUpgradeBuildNo = db_reader("AgentUpgradeBuildNo").ToString
                    End While
                End If
                db_reader.Dispose()
                db_command.Dispose()

                db.Dispose()
            End Using
        Catch ex As Exception
            AddLogging("General", "An error has occurred executing the call 'QuerySystemSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Maps a raw operating-system string to the OperatingSystem name of the first row in the table
    ''' that matches, or returns "" if none does.
    ''' </summary>
    Public Shared Function ReturnOSMatch(OperatingSystem As String, OSDataTable As DataTable) As String
        Dim MatchFound As String = ""
        ' The trademark and registered signs are removed and the text trimmed before comparing.
        ' For example, "Windows Server® 2019 Standard" becomes "Windows Server 2019 Standard".
        OperatingSystem = OperatingSystem.Replace("™", "")
        OperatingSystem = OperatingSystem.Replace("®", "")
        OperatingSystem = OperatingSystem.Trim()

        For Each row As DataRow In OSDataTable.Rows
            ' A string containing "datacenter" must equal an ADAttribute exactly, ignoring case.
            ' Any other string matches the first row whose ADAttribute appears anywhere in it, so
            ' a shorter attribute earlier in the table can match before a more specific one.
            If OperatingSystem.ToString().ToLower().Contains("datacenter") Then
                If OperatingSystem.ToLower() = row("ADAttribute").ToString().ToLower() Then
                    MatchFound = row("OperatingSystem").ToString()
                    Return MatchFound
                End If
            Else
                If OperatingSystem.ToLower().Contains(row("ADAttribute").ToString().ToLower()) Then
                    MatchFound = row("OperatingSystem").ToString()
                    Return MatchFound
                End If
            End If
        Next

        Return MatchFound
    End Function

    ''' <summary>
    ''' Returns the HostType of the first row whose OperatingSystem equals the argument, ignoring
    ''' case, or "" if no row does. It expects the table from QueryWindowsLinuxOperatingSystems.
    ''' </summary>
    Public Shared Function ReturnHostType(OperatingSystem As String, OSDataTable As DataTable) As String
        Dim MatchFound As String = ""

        For Each row As DataRow In OSDataTable.Rows
            If OperatingSystem.ToLower() = row("OperatingSystem").ToString().ToLower() Then
                MatchFound = row("HostType").ToString()
                Return MatchFound
            End If
        Next

        Return MatchFound
    End Function

    ''' <summary>
    ''' Returns everything in Path after the first occurrence of CN plus one more character, the
    ''' separator. Example: Path "CN=Server1,OU=Servers,DC=corp,DC=local" and CN "CN=Server1" give
    ''' index 0 and length 10; removing 11 characters leaves "OU=Servers,DC=corp,DC=local". If CN is
    ''' not found, it returns "".
    ''' </summary>
    Public Shared Function ReturnOUFromPath(Path As String, CN As String) As String
        Dim RelativeDN As String = ""

        Dim FindIndex As Integer = Path.IndexOf(CN)
        If FindIndex <> -1 Then
            Dim CNLength As Integer = CN.Length
            RelativeDN = Path.Remove(0, FindIndex + CNLength + 1)
        End If

        Return RelativeDN
    End Function

    ''' <summary>
    ''' Reports whether any row in the table holds the value in the given column. The method of
    ''' comparison depends on the column's DataType.
    ''' </summary>
    Public Shared Function QueryValueExistsInDataTable(DataTable As DataTable, Field As String, FieldValue As String) As Boolean
        Dim FoundMatchingValue As Boolean = False

        Dim filteredData
        If DataTable.Columns(Field).DataType = Type.GetType("System.String") Then
            ' For String columns the match ignores case, and null or empty cells are skipped
            ' first, so an empty FieldValue never matches.
            filteredData = DataTable.AsEnumerable().Where(Function(myRow) Not String.IsNullOrEmpty(myRow.Field(Of String)(Field)) AndAlso myRow.Field(Of String)(Field).ToLower() = FieldValue.ToLower())
        Else
            ' For any other column type, each cell is read as Integer and compared with
            ' CDbl(FieldValue). For example, "5" matches 5, while a non-numeric FieldValue makes
            ' CDbl throw when the rows are enumerated.
            filteredData = DataTable.AsEnumerable().Where(Function(myRow) myRow.Field(Of Integer)(Field) = CDbl(FieldValue))
        End If
        ' The Where query runs lazily during this loop, and any single row yielded sets the result
        ' to True.
        For Each returnRow As DataRow In filteredData
            FoundMatchingValue = True
        Next
        filteredData = Nothing

        Return FoundMatchingValue
    End Function

    ''' <summary>
    ''' Runs a PowerShell script in a new runspace and returns all of its output as one string. A
    ''' script that fails CheckForReservedWords is not run, and a failure message is returned
    ''' instead.
    ''' </summary>
    Public Shared Function RunPowerShellScript(scriptText As String) As String
        Dim strOutputBuiler As StringBuilder = New StringBuilder()

        If CheckForReservedWords(scriptText) = True Then
            Using runspace As Runspaces.Runspace = Runspaces.RunspaceFactory.CreateRunspace()
                runspace.Open()

                Dim pipeline As Runspaces.Pipeline = runspace.CreatePipeline()
                pipeline.Commands.AddScript(scriptText)
                ' Adding Out-String to the pipeline turns the script's output objects into
                ' formatted text before they are returned.
                pipeline.Commands.Add("Out-String")

                ' Invoke returns a finished collection, which is why the runspace can be closed
                ' before the results are read. Errors thrown by the script or the pipeline
                ' propagate to the caller.
                Dim results As System.Collections.ObjectModel.Collection(Of PSObject) = pipeline.Invoke()
                runspace.Close()
                runspace.Dispose()

                For Each obj As PSObject In results
                    strOutputBuiler.AppendLine(obj.ToString())
                Next

                If Not results Is Nothing Then
                    results = Nothing
                End If

                If Not pipeline Is Nothing Then
                    pipeline.Dispose()
                End If
            End Using
        Else
            strOutputBuiler.AppendLine("Failure: Reserved word detected - script execution not allowed." & vbCrLf)
        End If

        ' Every Environment.NewLine is removed, the ones AppendLine adds included. Multi-line
        ' output therefore comes back as one line with no separators, and the failure message
        ' loses its trailing vbCrLf.
        Return strOutputBuiler.ToString().Replace(Environment.NewLine, "")
    End Function

    ''' <summary>
    ''' Returns False if the script text contains either blocked term, compared without regard to
    ''' case as a plain substring. Otherwise it returns True, meaning the script may run.
    ''' </summary>
    Public Shared Function CheckForReservedWords(scriptText As String) As Boolean
        Dim OKToRun As Boolean = True

        If scriptText.ToLower.Contains("web.config") Then
            OKToRun = False
        End If
        If scriptText.ToLower.Contains("aspnet_regiis.exe") Then
            OKToRun = False
        End If

        Return OKToRun
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside SQL or PowerShell single-quoted strings. The straight
    ''' quote and each of the four typographic single-quote variants named below are replaced with
    ''' two straight quotes, so "O’Brien" becomes "O''Brien".
    ''' </summary>
    Public Shared Function EscapeSingleQuotes(StringValue As String) As String
        Dim NewStringValue As String = ""

        ' In VB, Nothing compares equal to "", so both an empty and a Nothing argument return "".
        If StringValue <> "" Then
            Dim SingleStraightQuote As Char = Convert.ToChar(&H27)
            Dim SingleLeftCurlyQuote As Char = Convert.ToChar(&H2018)
            Dim SingleRightCurlyQuote As Char = Convert.ToChar(&H2019)
            Dim SingleLowQuoteSymbol As Char = Convert.ToChar(&H201A)
            Dim SingleHighReversedQuote As Char = Convert.ToChar(&H201B)

            NewStringValue = StringValue.Replace(SingleStraightQuote.ToString(), "''") _
                                        .Replace(SingleLeftCurlyQuote.ToString(), "''") _
                                        .Replace(SingleRightCurlyQuote.ToString(), "''") _
                                        .Replace(SingleLowQuoteSymbol.ToString(), "''") _
                                        .Replace(SingleHighReversedQuote.ToString(), "''")
        End If

        Return NewStringValue
    End Function

    Public Shared Function GetDotNetVersion() As String
        Dim KeyDotVersion As String = ""

        ' Reads the Release value from the v4 Full setup key through the 32-bit registry view of
        ' HKLM, and hands it to CheckFor45DotVersion to get a label.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            Dim releaseKey As Integer = Convert.ToInt32(ndpKey.GetValue("Release"))
            KeyDotVersion = CheckFor45DotVersion(releaseKey)
        End Using

        Return KeyDotVersion
    End Function

    ''' <summary>
    ''' Turns a Release number into a label by testing the thresholds from highest to lowest, so the
    ''' first one passed gives the most specific label. For example, 380000 fails 393273 but passes
    ''' 379893 and gives "4.5.2 or later", while any value below 378389 gives the "No ..." text.
    ''' </summary>
    Public Shared Function CheckFor45DotVersion(releaseKey As Integer) As String
        Dim FrameworkVersion As String = ""

        Try
            If releaseKey >= 393273 Then
                Return "4.6 RC or later"
            End If
            If releaseKey >= 379893 Then
                Return "4.5.2 or later"
            End If
            If releaseKey >= 378675 Then
                Return "4.5.1 or later"
            End If
            If releaseKey >= 378389 Then
                Return "4.5 or later"
            End If

            Return "No 4.5 or later version detected"
        Catch e As Exception
            FrameworkVersion = "No 4.5 or later version detected"
        End Try

        Return FrameworkVersion
    End Function

    ''' <summary>
    ''' Returns True only when the Install value under the PowerShell\3 key is "1". If the key or
    ''' the value is missing, GetValue returns Nothing, ToString throws, and the Catch returns
    ''' False.
    ''' </summary>
    Public Shared Function Powershell3Exists() As Boolean
        Dim ReturnValue As Boolean
        Try
            If Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\PowerShell\3", "Install", Nothing).ToString().Equals("1") Then
                ReturnValue = True
            Else
                ReturnValue = False
            End If
        Catch e As Exception
            ReturnValue = False
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Saves the upgrade build number to SystemSettings and then copies it into GlobalSettings, so
    ''' the stored value and the one in memory agree without calling QuerySystemSettings again.
    ''' </summary>
    Public Shared Sub UpdateSystemSettings(AgentUpgradeBuildNo As String)
        Dim sqlCmd As String = ""

        Using db As New SQLiteConnection("data source=" & GlobalSettings.AgentFolder & "\App_Data\PasswordstateAgent.db")
            ' The UPDATE has no WHERE clause, so it changes every row in SystemSettings.
            sqlCmd = "UPDATE [SystemSettings] SET AgentUpgradeBuildNo = ?"
            Dim cmd As New SQLiteCommand(sqlCmd, db)
            cmd.Parameters.AddWithValue("AgentUpgradeBuildNo", AgentUpgradeBuildNo)
            db.Open()
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End Using

        ' This line runs only after the write succeeds. If ExecuteNonQuery throws, the exception
        ' propagates and the global value stays as it was.
        GlobalSettings.AgentUpgradeBuildNo = AgentUpgradeBuildNo
    End Sub

End Class
End Namespace
