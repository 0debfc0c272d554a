' Part of the Venta form that runs an on-screen keypad, building the text of TextBoxEntregado one
' character per button press.
Partial Public Class Venta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each key appends its character to the end of the current text, so characters build up in
    ''' press order; pressing 7 then 0 on "1" gives "170".
    ''' </summary>
    Private Sub Buttond7_Click(sender As Object, e As EventArgs) Handles Buttond7.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text + "7"
    End Sub

    Private Sub Buttond8_Click(sender As Object, e As EventArgs) Handles Buttond8.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text + "8"
    End Sub

    Private Sub Buttond9_Click(sender As Object, e As EventArgs) Handles Buttond9.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text + "9"
    End Sub

    Private Sub Buttond0_Click(sender As Object, e As EventArgs) Handles Buttond0.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text + "0"
    End Sub

    ''' <summary>
    ''' The comma is appended like a digit, without looking at what the text already holds.
    ''' </summary>
    Private Sub Buttondcoma_Click(sender As Object, e As EventArgs) Handles Buttondcoma.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text + ","
    End Sub

End Class
