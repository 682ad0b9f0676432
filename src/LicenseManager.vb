Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Filled by GetAllLicensesAsync through Json.NET's ToObject, which matches the keys clientGuid and
''' clientAlias to these properties without regard to case.
''' </summary>
Public Class LicenseRecord
    Public Property ClientGuid As String
    Public Property ClientAlias As String
End Class

''' <summary>
''' The desk server's licence API: a form POST with an "action" field, answered in JSON with "ok".
''' A request that fails throws.
''' </summary>
Public Module LicenseManager
    ''' <summary>
    ''' Each call gets its own HttpClient, disposed once the body is read; a non-success status
    ''' throws from EnsureSuccessStatusCode, and an "ok" that is false or missing throws with the
    ''' server's "message" as its text.
    ''' </summary>
    Private Async Function PostAsync(values As Dictionary(Of String, String)) As Task(Of JObject)
        Using client As New HttpClient()
            Dim response = Await client.PostAsync(ServerSettings.DeskServer & "/license_api.php", New FormUrlEncodedContent(values))
            response.EnsureSuccessStatusCode()
            Dim json = JObject.Parse(Await response.Content.ReadAsStringAsync())
            If Not json.Value(Of Boolean)("ok") Then Throw New HttpRequestException(json.Value(Of String)("message"))
            Return json
        End Using
    End Function

    Public Async Function IsSupportLicensedAsync(clientGuid As Guid) As Task(Of Boolean)
        Dim json = Await PostAsync(New Dictionary(Of String, String) From {{"action", "check"}, {"guid", clientGuid.ToString()}})
        ' A reply without "licensed" reads as False.
        Return json.Value(Of Boolean)("licensed")
    End Function

    Public Async Function RegisterLicenseAsync(clientGuid As Guid, clientAlias As String) As Task
        ' The reply is not kept: PostAsync throws if the server refuses the registration.
        Await PostAsync(New Dictionary(Of String, String) From {{"action", "register"}, {"guid", clientGuid.ToString()}, {"alias", clientAlias}})
    End Function

    Public Async Function GetAllLicensesAsync() As Task(Of List(Of LicenseRecord))
        Dim json = Await PostAsync(New Dictionary(Of String, String) From {{"action", "list"}})
        Return json("licenses").ToObject(Of List(Of LicenseRecord))()
    End Function
End Module
