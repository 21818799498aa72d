Namespace Passwordstate
''' <summary>
''' Settings and state shared by every part of the agent: read from the config file, set by the
''' agent poll, and the flags the timer handlers coordinate through.
''' </summary>
Public Module GlobalSettings

    ' This agent's build number: sent as AgentBuildNo and compared with the API's BuildNo.
    Public BuildNo As String = "8900"
    Public APIBuildNo As String = "8900"

    Public AgentPollInProgress As Boolean = False
    ' InitialiseService polls only while this is True.
    Public OkayToProccess As Boolean = True
    Public InMaintenanceWindow As Boolean = False
    Public TableRefreshInProgress As Boolean = False
    Public DiscoveryInProgress As Boolean = False
    Public PasswordResetInProgress As Boolean = False
    Public AccountHeartbeatInProgress As Boolean = False
    Public HostHeartbeatInProgress As Boolean = False

    Public AgentFolder As String = ""
    Public SiteID As String = ""
    Public InTransitKey As String = ""
    Public PasswordstateURL As String = ""
    Public FIPSMode As String = ""
    Public APIChecksum As String = ""
    Public ActualHostName As String = ""
    Public EncryptionKey As Byte()

    Public AgentPollFrequency As String = ""
    Public MaintenanceStart As String = ""
    Public MaintenanceFinish As String = ""
    Public OpenTimeout As String = ""
    Public OperationTimeout As String = ""
    Public ODPNETFolder As String = ""
    Public HBPingRequests As String = ""
    Public PingPacketSize As String = ""
    Public HBPingTimeout As String = ""
    Public HBOpenPortTimeout As String = ""
    Public GatewayURL As String = ""
    Public AgentUpgradeBuildNo As String = ""

End Module
End Namespace
