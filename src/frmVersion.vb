' Posts a version number and a description of its improvement as form fields to the desk server's
' version API, then reads the JSON reply. Its "ok" flag decides between a success message and the
' server's own message.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class frmVersion

    Private Async Sub btnRegistrar_Click(sender As Object, e As EventArgs) Handles btnRegistrar.Click
        ' The numeric control's Decimal value is rounded to the nearest integer, with ties going
        ' to the even number, so 2.5 becomes 2.
        Dim version As Integer = Convert.ToInt32(nudVersion.Value)
        Dim mejora As String = txtMejora.Text.Trim()

        ' Trimming first means a description of only spaces is also rejected, before any request
        ' is sent.
        If mejora = "" Then
            MessageBox.Show("Describe la mejora.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using client As New HttpClient()
            Dim values As New Dictionary(Of String, String)()
            values.Add("action", "register")
            values.Add("version", version.ToString())
            values.Add("mejora", mejora)
            Dim content As New FormUrlEncodedContent(values)

            Try
                Dim response As HttpResponseMessage = Await client.PostAsync(ServerSettings.DeskServer & "/version_api.php", content)
                Dim responseString As String = Await response.Content.ReadAsStringAsync()
                Dim json As JObject = JObject.Parse(responseString)

                If json.Value(Of Boolean)("ok") Then
                    MessageBox.Show("Versión registrada correctamente.", "OK", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' The form closes only on success, so after a server error the entered values
                    ' remain for another attempt.
                    Me.Close()
                Else
                    MessageBox.Show("Error: " & json.Value(Of String)("message"), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Catch ex As Exception
                ' No answer, or one that is not JSON, such as an error page.
                MessageBox.Show("No se pudo registrar la versión: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

End Class
