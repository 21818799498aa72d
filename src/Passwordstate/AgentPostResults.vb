Namespace Passwordstate
''' <summary>
''' The JSON body of every post to the API: the encrypted, hex-encoded results and their job.
''' </summary>
Public Class AgentPostResults

    Public Property EncryptedData As String
    Public Property ElapsedTime As String
    Public Property DiscoveryJobID As String

End Class
End Namespace
