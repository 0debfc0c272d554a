''' <summary>
''' Covers how the sales form builds its sale: product panels, adding lines, the ticket keypad,
''' recovering stored tickets, clearing the sale and leaving for the menu. Every test logs in and
''' opens Venta through AbrirVenta, then acts through Pulsar and Añadir on the UI thread. It reads
''' the grid through Columna and the panel's buttons through Productos.
''' </summary>
Public Class VentaTests
    Inherits Entorno

    ''' <summary>
    ''' The names of the panel's buttons, in display order; each name is a product id.
    ''' </summary>
    Private Function Productos(venta As Kiosko_Calrirel.Venta) As String()
        Return venta.FlowLayoutPanelBEBIDAS.Controls.Cast(Of Control)().Select(Function(b) b.Name).ToArray()
    End Function

    <Fact>
    Public Sub Los_paneles_muestran_solo_los_productos_en_uso_de_su_categoria()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Pulsar(venta.Buttoncafes)
                     ' The order is the panel's own, not ascending id.
                     Assert.Equal({"2", "1", "3"}, Productos(venta))
                     Dim cafe = venta.FlowLayoutPanelBEBIDAS.Controls("2")
                     Assert.Equal("Cafe con leche", cafe.Text)
                     Assert.NotNull(cafe.BackgroundImage)
                     Pulsar(venta.ButtonPanelSalado)
                     Assert.Equal("Salado", venta.Labelpanel.Text)
                     Assert.Equal({"4", "5"}, Productos(venta))
                     ' Switching panels disposes the previous buttons instead of hiding them, so
                     ' references to them go stale.
                     Assert.True(cafe.IsDisposed)
                     Dim bocadillo = venta.FlowLayoutPanelBEBIDAS.Controls("4")
                     Pulsar(venta.Buttoncafes)
                     Assert.True(bocadillo.IsDisposed)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Un_producto_añade_una_fila_y_otra_vez_suma_uno_a_su_cantidad()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "1", "1")
                     Añadir(venta, venta.ButtonPanelSalado, "4")
                     Assert.Equal({2, 1}, Columna(venta, "Cant").Select(Function(c) CInt(c)))
                     Assert.Equal({"Cafe solo", "Bocadillo"}, Columna(venta, "Producto"))
                     ' Cafe solo twice at 1,20 makes 2,40 and the Bocadillo is 3,50; TextBoxtotal
                     ' shows their sum, 5,90, with two decimals, and CATID holds each line's
                     ' category.
                     Assert.Equal({2.4D, 3.5D}, Columna(venta, "Total").Select(Function(t) CDec(t)))
                     Assert.Equal({7, 2}, Columna(venta, "CATID").Select(Function(c) CInt(c)))
                     Assert.Equal("5,90", venta.TextBoxtotal.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub El_teclado_escribe_el_numero_de_ticket_y_Limpiar_lo_borra()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     ' The button numbers do not follow the digits: Button12 types 1, Button20
                     ' types 7 and Button21 types 0.
                     For Each boton In {venta.Button12, venta.Button13, venta.Button14, venta.Button17, venta.Button16,
                                        venta.Button15, venta.Button20, venta.Button19, venta.Button18, venta.Button21}
                         Pulsar(boton)
                     Next
                     Assert.Equal("1234567890", venta.TextBoxtkbus.Text)
                     Pulsar(venta.ButtonLimpTk)
                     Assert.Equal("", venta.TextBoxtkbus.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Recuperar_carga_el_ticket_y_solo_las_lineas_pendientes_si_se_pide()
        ' Ticket 7 has a pending Bocadillo line (state 0, 2 × 3,50 = 7) and a Cafe solo line in
        ' state 1; ticket 8 must not appear.
        Consultar("Calrireleventos", Traza & "(7, 4, 2, 3.5, 7, 1, '2026-01-01 10:00:00', 0), (7, 1, 1, 1.2, 1.2, 1, '2026-01-01 10:00:00', 1), (8, 5, 1, 2.2, 2.2, 1, '2026-01-01 10:00:00', 0)")
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "2")
                     Pulsar(venta.Button20)
                     ' Recuperar replaces the grid, so the coffee added first is gone, and with
                     ' CheckBoxSoloPend checked only the state-0 lines load.
                     Pulsar(venta.ButtonRecuperar)
                     Assert.Equal({"Bocadillo"}, Columna(venta, "Producto"))
                     Assert.Equal({7}, Columna(venta, "Ticket").Select(Function(t) CInt(t)))
                     Assert.Equal({2}, Columna(venta, "CATID").Select(Function(c) CInt(c)))
                     Assert.Equal("7,00", venta.TextBoxtotal.Text)
                     venta.CheckBoxSoloPend.Checked = False
                     ' Unchecked, every line of ticket 7 loads: 7 + 1,20 = 8,20.
                     Pulsar(venta.ButtonRecuperar)
                     Assert.Equal({"Bocadillo", "Cafe solo"}, Columna(venta, "Producto"))
                     Assert.Equal("8,20", venta.TextBoxtotal.Text)

                     Dim avisos = Dialogos.Count
                     Pulsar(venta.ButtonLimpTk)
                     Pulsar(venta.ButtonRecuperar)
                     ' An empty number and then ticket 0, which has no lines, add two messages in
                     ' all and leave the grid with its two lines.
                     Pulsar(venta.Button21)
                     Pulsar(venta.ButtonRecuperar)
                     Assert.Equal(avisos + 2, Dialogos.Count)
                     Assert.Equal(2, venta.DataGridViewventa.Rows.Count)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Limpiar_vacia_la_venta()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "3")
                     Pulsar(venta.ButtonLimpGrid)
                     Assert.Equal(0, venta.DataGridViewventa.Rows.Count)
                     ' An empty sale shows a bare 0, not 0,00.
                     Assert.Equal("0", venta.TextBoxtotal.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Salir_vuelve_al_menu_y_la_venta_sigue_al_volver()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "3")
                     Pulsar(venta.ButtonSalir)
                     Assert.True(Formularios.MenuB.Visible)
                     ' The form is only hidden, so My.Forms hands back the same instance with its
                     ' lines intact.
                     Assert.False(venta.Visible)
                     Pulsar(Formularios.MenuB.Buttonventa)
                     Assert.Same(venta, Formularios.Venta)
                     Assert.Equal({"Infusion"}, Columna(venta, "Producto"))
                 End Sub)
    End Sub
End Class
