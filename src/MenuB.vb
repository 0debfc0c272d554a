Public Class MenuB

    ' Venta and Cierre show this menu again with their Salir button.
    Private Sub Buttonventa_Click(sender As Object, e As EventArgs) Handles Buttonventa.Click
        Venta.Show()
        Me.Hide()
    End Sub

    Private Sub Buttoncierre_Click(sender As Object, e As EventArgs) Handles Buttoncierre.Click
        Cierre.Show()
        Me.Hide()
    End Sub

    Private Sub Buttonsalir_Click(sender As Object, e As EventArgs) Handles Buttonsalir.Click
        Application.Exit()
    End Sub
End Class
