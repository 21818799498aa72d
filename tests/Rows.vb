''' <summary>
''' Rows as the central server sends them, with every column the agent reads: empty unless given.
''' Later values override earlier ones.
''' </summary>
Public Module Rows

    ''' <summary>
    ''' Builds one row: each space-separated name in Columns starts as an empty string, then Values
    ''' is read as name/value pairs that overwrite or add keys. For example, Row("A B", "B", 1, "C",
    ''' 2) gives A = "", B = 1 and C = 2. An odd number of Values makes Values(i + 1) run past the
    ''' end and throw.
    ''' </summary>
    Public Function Row(Columns As String, ParamArray Values As Object()) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For Each column As String In Columns.Split(" "c)
            ' Unset columns hold "" rather than Nothing, so code that reads them as strings gets
            ' an empty value.
            result(column) = ""
        Next
        ' Pairs are applied in order after the defaults, so a repeated name keeps its last value.
        For i As Integer = 0 To Values.Length - 1 Step 2
            result(CStr(Values(i))) = Values(i + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Appended to the reset and heartbeat column lists, so both rows carry all ten generic fields
    ''' as "".
    ''' </summary>
    Private Const GenericFields As String = "GenericField1 GenericField2 GenericField3 GenericField4 GenericField5 GenericField6 GenericField7 GenericField8 GenericField9 GenericField10"

    ''' <summary>
    ''' The caller's Values are concatenated after these defaults and so override them. For example,
    ''' ResetTask("ScriptID", 5) yields ScriptID 5 instead of 2.
    ''' </summary>
    Public Function ResetTask(ParamArray Values As Object()) As Dictionary(Of String, Object)
        Return Row("Title URL OldPassword ADDomainNetBIOS FQDN ADDomainLDAP PrivilegedAccountUserName PrivilegedAccountPassword EnablePassword KeyType PassPhrase PrivateKey SQLInstanceName DatabasePortNumber RemoteConnectionPortNumber OperatingSystem ScriptName Script " & GenericFields,
                   New Object() {"ResetTaskQueueID", 1, "PasswordID", 1, "ScriptID", 2, "HostID", 1, "HostName", "web01.corp.test", "UserName", "svc_web", "Password", "N3w-Pass",
                                 "ADAccount", False, "LDAP", True, "Inbuilt", "False", "Template", "False", "Dependencies", "0", "DelayPasswordResetTasks", "0"}.Concat(Values).ToArray())
    End Function

    ''' <summary>
    ''' Same override order as ResetTask. Here most defaults are strings, such as "1" and "True",
    ''' not numbers or booleans.
    ''' </summary>
    Public Function DiscoveryJob(ParamArray Values As Object()) As Dictionary(Of String, Object)
        Return Row("JobName JobDescription RemoteConnectionType RemoteConnectionPortNumber FQDN OperatingSystems LastLogon PrivilegedAccountUserName PrivilegedAccountPassword EnablePassword IncHostName IncTagName ExcHostName ExcTagName AccountsToDiscover AccountsToExclude AdminGroupName KeyType PassPhrase PrivateKey Description PasswordList DiscoverDependencies WindowsAccountTypeID ADAccountTypeID ADDomainNetBIOS OUs SecurityGroups",
                   New Object() {"DiscoveryJobID", "1", "PopulateTagWithOU", "True", "HostNotFound", "0", "LDAP", "True", "PasswordListID", "5", "ScriptID", "0", "TreePath", "\", "Title", "[UserName] on [HostName]"}.Concat(Values).ToArray())
    End Function

    ''' <summary>
    ''' Caller pairs go after the defaults, so a test can replace HostName or AccountType while
    ''' keeping the rest of the row.
    ''' </summary>
    Public Function HeartbeatAccount(ParamArray Values As Object()) As Dictionary(Of String, Object)
        Return Row("PrivilegedAccountUserName PrivilegedAccountPassword EnablePassword KeyType PassPhrase PrivateKey SQLInstanceName DatabasePortNumber RemoteConnectionPortNumber Title URL ADDomainNetBIOS FQDN " & GenericFields,
                   New Object() {"PasswordListID", 7, "CombinedTreePath", "\Servers", "HostID", "1", "HostName", "web01.corp.test", "AccountType", "Windows", "Inbuilt", "False", "LDAP", "True"}.Concat(Values).ToArray())
    End Function

End Module
