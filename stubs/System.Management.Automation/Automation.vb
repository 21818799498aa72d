' Stand-in for Windows PowerShell's System.Management.Automation, which is not served for .NET
' Framework outside Windows. It holds only the members the agent calls. A pipeline runs in pwsh
' (PowerShell 7, found on the PATH) as one script: the script, then each command after it, joined
' by "|". Invoke returns what the pipeline writes, and a script that stops with an error makes
' Invoke throw with pwsh's message, as the engine does.
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Namespace System.Management.Automation

    Public Class PSObject

        Private ReadOnly BaseObject As Object

        Public Sub New(obj As Object)
            BaseObject = obj
        End Sub

        Public Overrides Function ToString() As String
            Return BaseObject.ToString()
        End Function

    End Class

    Public Class RuntimeException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace

Namespace System.Management.Automation.Runspaces

    Public Class RunspaceFactory

        Public Shared Function CreateRunspace() As Runspace
            Return New Runspace()
        End Function

    End Class

    Public Class Runspace
        Implements IDisposable

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Function CreatePipeline() As Pipeline
            Return New Pipeline()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class CommandCollection

        Friend ReadOnly Parts As New List(Of String)

        Public Sub AddScript(scriptContents As String)
            Parts.Add("& {" & vbLf & scriptContents & vbLf & "}")
        End Sub

        Public Sub Add(command As String)
            Parts.Add(command)
        End Sub

    End Class

    Public Class Pipeline
        Implements IDisposable

        Public ReadOnly Property Commands As New CommandCollection

        Public Function Invoke() As Collection(Of PSObject)
            ' -File keeps pwsh from writing terminal escape codes into what it prints.
            Dim scriptFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".ps1")
            File.WriteAllText(scriptFile, "try {" & vbLf & String.Join(" | ", Commands.Parts) & vbLf & "} catch { [Console]::Error.Write($_.Exception.Message); exit 1 }", New UTF8Encoding(True))
            Try
                Dim startInfo As New ProcessStartInfo("pwsh", "-NoLogo -NoProfile -NonInteractive -File """ & scriptFile & """")
                startInfo.UseShellExecute = False
                startInfo.RedirectStandardOutput = True
                startInfo.RedirectStandardError = True
                startInfo.StandardOutputEncoding = Encoding.UTF8
                startInfo.StandardErrorEncoding = Encoding.UTF8

                Using pwsh As Process = Process.Start(startInfo)
                    Dim errorText = pwsh.StandardError.ReadToEndAsync()
                    Dim output As String = pwsh.StandardOutput.ReadToEnd()
                    pwsh.WaitForExit()
                    If pwsh.ExitCode <> 0 Then
                        Throw New RuntimeException(errorText.Result)
                    End If
                    Return New Collection(Of PSObject) From {New PSObject(output)}
                End Using
            Finally
                File.Delete(scriptFile)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
