Namespace Passwordstate
''' <summary>
''' Reset results waiting in the local database to be sent: ResetsInProgress is "True" or "False".
''' </summary>
Public Class ResetsTracking

    Public Shared ResetsInProgress As String = "False"
    Public Shared ElapsedTime As String = ""

End Class
End Namespace
