Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace Passwordstate
''' <summary>
''' Brings the Agent Upgrade Service's files up to the build the API names. The files come from the
''' API as rows of FileName and FileData (base64), and are written under AgentFolder\UpgradeService.
''' </summary>
Public Class UpgradeServiceMaintenance

    ''' <summary>
    ''' Fetches this site's upgrade service files from the API and writes them to disk. It sends a
    ''' GET to /remoteagent/upgradeservice/&lt;SiteID&gt; with the APIChecksum header and blocks on
    ''' .Result. On a 200 answer, the body (hex text) becomes bytes, is AES-decrypted with the
    ''' shared key, and is read as a DataTable. Each row's FileData is base64-decoded and written as
    ''' FileName under AgentFolder\UpgradeService, which is created first; WriteAllBytes replaces
    ''' any file already there. Any other status is logged and reported to the API, while exceptions
    ''' go to LogHTTPException. No build number is stored here.
    ''' </summary>
    Public Shared Sub PerformUpgradeServiceUpgrade()

        Try
            Dim URL As String = GlobalSettings.PasswordstateURL & "/remoteagent/upgradeservice/" & GlobalSettings.SiteID

            Dim client As New HttpClient
            client.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)

            Dim response As HttpResponseMessage = client.GetAsync(URL).Result
            If response.StatusCode = HttpStatusCode.OK Then

                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(response.Content.ReadAsStringAsync.Result)))

                Common.AddLogging("General", "Started upgrading the Agent Upgrade Service.")

                Dim UpgradeServiceFolder As String = GlobalSettings.AgentFolder & "\UpgradeService\"
                Directory.CreateDirectory(UpgradeServiceFolder)

                For Each dr As DataRow In dt.Rows
                    File.WriteAllBytes(UpgradeServiceFolder & dr("FileName").ToString(), Convert.FromBase64String(dr("FileData").ToString()))
                Next

                response.Dispose()
                client.Dispose()
                dt.Dispose()

                Common.AddLogging("General", "Finished upgrading the Agent Upgrade Service.")

            Else
                Common.AddLogging("General", "API Call error for PerformUpgradeServiceUpgrade = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
                Common.ReportErrorBackToAPI("API Call error for PerformUpgradeServiceUpgrade = " & response.StatusCode.ToString + ", " + response.ReasonPhrase.ToString)
            End If

        Catch ex As Exception
            Common.LogHTTPException("PerformUpgradeServiceUpgrade", ex, False)
        End Try

    End Sub

End Class
End Namespace
