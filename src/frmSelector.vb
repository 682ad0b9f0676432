''' <summary>
''' Opens the client or support form modally while this selector stays hidden, then closes the
''' selector once that form is dismissed.
''' </summary>
Public Class frmSelector
    Private Sub btnCliente_Click(sender As Object, e As EventArgs) Handles btnCliente.Click
        Dim frmClient As New frmClient
        Me.Hide()
        frmClient.ShowDialog()
        Me.Close()
    End Sub

    Private Sub btnSoporte_Click(sender As Object, e As EventArgs) Handles btnSoporte.Click
        Dim frmSupport As New frmSupport
        Me.Hide()
        frmSupport.ShowDialog()
        Me.Close()
    End Sub
End Class
