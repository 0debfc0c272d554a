' The exit button's handler shows MenuB, then hides and disposes this form.
Imports System.Data.OleDb

Partial Public Class Cierre
    Inherits System.Windows.Forms.Form

#Region "Botón  Salir"

    Private Sub Buttoncrsalir_Click(sender As Object, e As EventArgs) Handles Buttoncrsalir.Click
        MenuB.Show()
        Me.Hide()
        ' After disposal this instance cannot be shown again, so reopening needs a new instance.
        Me.Dispose()
    End Sub

#End Region

End Class
