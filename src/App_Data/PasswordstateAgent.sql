-- The agent's local copy of the central server's tables, and the results it holds while the
-- server can't be reached. ScriptCommands, ScriptConditions and SystemSettings are made by the
-- agent itself (TableMaintenance.Build8835_CreateTables).
CREATE TABLE Hosts (HostID INTEGER, HostName TEXT, HostType TEXT, OperatingSystem TEXT, DatabaseServerType TEXT, SQLInstanceName TEXT, DatabasePortNumber TEXT, RemoteConnectionType TEXT, RemoteConnectionPortNumber TEXT, Tag TEXT, DiscoveryJobID INTEGER);
CREATE TABLE Scripts (ScriptID INTEGER, ScriptName TEXT, Script TEXT, Inbuilt INTEGER);
CREATE TABLE ValidationScripts (ScriptID INTEGER, ScriptName TEXT, Script TEXT, Inbuilt INTEGER);
CREATE TABLE DiscoveryScripts (ScriptID INTEGER, ScriptName TEXT, Script TEXT);
CREATE TABLE AccountTypes (AccountTypeID INTEGER, AccountType TEXT);
CREATE TABLE HostTypes (HostTypeID INTEGER, HostType TEXT);
CREATE TABLE OperatingSystems (OperatingSystemID INTEGER, OperatingSystem TEXT, HostTypeID INTEGER, ADAttribute TEXT);
CREATE TABLE DiscoveryOUs (OUID INTEGER, ADOU TEXT, DiscoveryJobID INTEGER, RecurseChildOUs TEXT);
CREATE TABLE HostDiscoveryResults (HostName TEXT, OperatingSystem TEXT, Tag TEXT, HostType TEXT, Status TEXT);
CREATE TABLE AccountDiscoveryResults (HostID TEXT, HostName TEXT, OperatingSystem TEXT, UserName TEXT, NewTitle TEXT, AccountTypeID TEXT, NewDescription TEXT, Results TEXT);
CREATE TABLE DependencyDiscoveryResults (HostID TEXT, HostName TEXT, OperatingSystem TEXT, UserName TEXT, NewTitle TEXT, NewDescription TEXT, AccountType TEXT, AccountTypeID TEXT, ValidationScriptID TEXT, DependencyType TEXT, DependencyName TEXT, Results TEXT);
CREATE TABLE ResetResults (ResetTaskQueueID TEXT, ExecutionTime TEXT, Outcome TEXT, ScriptName TEXT, ScriptResults TEXT, HostID TEXT, HostName TEXT, TaskID TEXT, Dependency TEXT, DependencyType TEXT, DependencyName TEXT, DependencyCount TEXT);
