Namespace Passwordstate
''' <summary>
''' The one discovery job whose results wait in the local database to be sent; "0" when none.
''' </summary>
Public Class DiscoveryJobTracking

    Public Shared DiscoveryJobID As String = "0"
    Public Shared JobType As String = ""
    Public Shared ElapsedTime As String = ""

End Class
End Namespace
