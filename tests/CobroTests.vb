''' <summary>
''' Checks payment at the sales form: the change arithmetic, how paying by cash or card numbers the
''' sale and writes its lines to trazas, what gets printed, and how a recovered ticket is cancelled.
''' Tests drive the form through AbrirVenta, Añadir and Pulsar, and queue in Respuestas the answers
''' for the dialogs a step will raise. Afterwards they read the database with Consultar and the
''' printed pages with Impresos, which needs a start time taken before anything prints.
''' </summary>
Public Class CobroTests
    Inherits Entorno

    <Fact>
    Public Sub Efectivo_calcula_lo_que_hay_que_devolver()
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "1")
                     Pulsar(venta.Buttonefectivo)
                     Pulsar(venta.Buttond5)
                     ' Cafe solo costs 1,20, so handing over 5 leaves 3,80; typing a comma and 5
                     ' makes 5,5 and the change 4,30. Amounts use a comma as decimal separator.
                     Assert.Equal("3,80", venta.TextBoxdev.Text)
                     Pulsar(venta.Buttondcoma)
                     Pulsar(venta.Buttond5)
                     Assert.Equal("5,5", venta.TextBoxEntregado.Text)
                     Assert.Equal("4,30", venta.TextBoxdev.Text)
                     ' Text that does not parse as an amount leaves the last change shown instead
                     ' of resetting it.
                     venta.TextBoxEntregado.Text = "5,5x"
                     Assert.Equal("4,30", venta.TextBoxdev.Text)
                     Pulsar(venta.Buttonliment)
                     Assert.Equal("", venta.TextBoxEntregado.Text)
                     Assert.Equal("0", venta.TextBoxdev.Text)
                     ' The coin buttons write to TextBoxent, not TextBoxEntregado; two presses
                     ' give 2, so the change is 2 − 1,20 = 0,80.
                     Pulsar(venta.Buttonm1)
                     Pulsar(venta.Buttonm1)
                     Assert.Equal("2", venta.TextBoxent.Text)
                     Assert.Equal("0,80", venta.TextBoxdev.Text)
                     Pulsar(venta.Buttonliment)
                     Assert.Equal("0", venta.TextBoxdev.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Cobrar_en_efectivo_registra_las_lineas_con_el_ticket_siguiente_y_lo_imprime()
        ' A seeded line with ticket 41 makes the next sale ticket 42; it takes TZID 1, so the new
        ' lines are expected at 2 and 3.
        Consultar("Calrireleventos", Traza & "(41, 3, 1, 1.3, 1.3, 1, '2026-01-01 10:00:00', 1)")
        Dim desde = Date.Now
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     ' Paying by card with an empty grid is refused with a message.
                     Pulsar(venta.Buttontarjeta)
                     Assert.Contains("No hay productos que cobrar", Dialogos)
                     Añadir(venta, venta.Buttoncafes, "1", "1", "2")
                     Pulsar(venta.Buttonefectivo)
                     Pulsar(venta.Buttonm1)
                     Pulsar(venta.Buttonlimp)
                     Assert.False(venta.Buttonlimp.Visible)
                     ' Both grid rows get the same new ticket number, and the grid keeps them
                     ' after payment.
                     Assert.Equal({42, 42}, Columna(venta, "Ticket").Select(Function(t) CInt(t)))
                     Assert.Equal({2, 3}, Columna(venta, "TZID").Select(Function(t) CInt(t)))
                 End Sub)
        Dim ticket = Impresos(desde, 1).Single()
        ' The ticket number is printed zero-padded to ten digits; the regexes accept any run of
        ' spaces because the text is extracted with its column layout.
        Assert.Contains("BK-0000000042", ticket)
        Assert.Matches("2 +Cafe solo +1,2 +2,40", ticket)
        Assert.Matches("1 +Cafe con leche +1,5 +1,50", ticket)
        Assert.Matches("TOTAL +3,9 €", ticket)
        Assert.Matches("Base 3,55 +%IVA 10 +IVA 0,36", ticket)
        Assert.Contains("Pagado en efectivo", ticket)
        ' TZID > 1 skips the seeded line; each stored line holds ticket, product id, quantity,
        ' line total (2 × 1,2 = 2,4), worker 1 and state 0.
        Dim trazas = Consultar("Calrireleventos", "select TZTicket, TZIDProducto, TZCantidad, TZTotal, TZIDTrabajador, TZEstado from trazas where TZID > 1 order by TZID").Rows
        Assert.Equal({"42 1 2 2,4 1 0", "42 2 1 1,5 1 0"}, trazas.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)))

        EnHiloUI(Sub()
                     Dim venta = Formularios.Venta
                     venta.CheckBoximptk.Checked = False
                     Añadir(venta, venta.Buttoncafes, "3")
                     Pulsar(venta.Buttonefectivo)
                     ' The next cash payment starts with the coin box empty; the earlier amount is
                     ' not carried over.
                     Assert.Equal("", venta.TextBoxent.Text)
                     Pulsar(venta.Buttonm1)
                     Assert.Equal("1", venta.TextBoxent.Text)
                     Pulsar(venta.Buttontarjeta)
                     ' Earlier rows keep ticket 42 while only the new line gets 43, and the
                     ' database gets one line for it.
                     Assert.Equal({42, 42, 43}, Columna(venta, "Ticket").Select(Function(t) CInt(t)))
                 End Sub)
        Assert.Equal(1, Consultar("Calrireleventos", "select * from trazas where TZTicket = 43").Rows.Count)
    End Sub

    <Fact>
    Public Sub Una_venta_con_comida_imprime_ademas_la_factura_de_la_comida()
        Dim desde = Date.Now
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.Buttoncafes, "1")
                     Añadir(venta, venta.ButtonPanelSalado, "4")
                     Pulsar(venta.Buttontarjeta)
                 End Sub)
        Dim tickets = Impresos(desde, 2)
        ' Two documents are printed; the one without the coffee is the food receipt, totalling the
        ' bocadillo's 3,50 rather than the sale's 4,70.
        Dim comida = tickets.Single(Function(t) Not t.Contains("Cafe solo"))
        Assert.Contains("Bocadillo", comida)
        Assert.Matches("TOTAL +3,5 €", comida)
        Assert.Contains("Pagado con tarjeta", comida)
        Assert.Contains("Cafe solo", tickets.Single(Function(t) t IsNot comida))
    End Sub

    <Fact>
    Public Sub Imprimir_imprime_la_venta_sin_cobrarla()
        Dim desde = Date.Now
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Añadir(venta, venta.ButtonPanelSalado, "5")
                     Pulsar(venta.ButtonImprimir)
                 End Sub)
        Dim ticket = Impresos(desde, 1).Single()
        Assert.Matches("1 +Tostada +2,2 +2,20", ticket)
        Assert.Matches("TOTAL +2,2 €", ticket)
        ' Printing alone writes no trazas line.
        Assert.Equal(0, Consultar("Calrireleventos", "select * from trazas").Rows.Count)
    End Sub

    <Fact>
    Public Sub Cancelar_marca_el_ticket_recuperado_con_el_motivo()
        Consultar("Calrireleventos", Traza & "(7, 4, 2, 3.5, 7, 1, '2026-01-01 10:00:00', 0), (8, 5, 1, 2.2, 2.2, 1, '2026-01-01 10:00:00', 0)")
        ' Joins TZEstado and TZMotivo per line in TZID order; a null motivo becomes empty text, so
        ' two untouched lines read "0  0 ".
        Dim estado = Function() String.Join(" ", Consultar("Calrireleventos", "select TZEstado, TZMotivo from trazas order by TZID").Rows.Cast(Of DataRow)().SelectMany(Function(r) r.ItemArray))
        EnHiloUI(Sub()
                     Dim venta = AbrirVenta()
                     Pulsar(venta.Button1)
                     Assert.Contains("No hay ticket para cancelar", Dialogos)
                     ' Button20 types 7 on the keypad, so Recuperar loads ticket 7.
                     Pulsar(venta.Button20)
                     Pulsar(venta.ButtonRecuperar)
                     ' One queued answer per dialog, in order: declining the confirmation changes
                     ' nothing, and then Yes with an empty reason is rejected with a message.
                     Respuestas.Enqueue(DialogResult.No)
                     Pulsar(venta.Button1)
                     Respuestas.Enqueue(DialogResult.Yes)
                     Respuestas.Enqueue("")
                     Pulsar(venta.Button1)
                     Assert.Contains("No se ha escrito el motivo de la cancelación del ticket", Dialogos)
                     Assert.Equal("0  0 ", estado())
                     Respuestas.Enqueue(DialogResult.Yes)
                     Respuestas.Enqueue("Se ha caído")
                     Pulsar(venta.Button1)
                 End Sub)
        Assert.Contains("¿Quieres cancelar el ticket: 7?", Dialogos)
        ' Only ticket 7's line is marked 1 with the reason; ticket 8 stays at 0 with no reason.
        Assert.Equal("1 Se ha caído 0 ", estado())
    End Sub

    <Fact>
    Public Sub Abrir_cajon_manda_una_pagina_en_blanco()
        Dim desde = Date.Now
        EnHiloUI(Sub() Pulsar(AbrirVenta().ButtonAbircj))
        ' The drawer is opened by printing a page with no text, so the extracted text is only
        ' whitespace.
        Assert.Equal("", Impresos(desde, 1).Single().Trim())
    End Sub

    <Fact>
    Public Sub El_vale_del_vaso_se_imprime_con_su_documento()
        Dim desde = Date.Now
        EnHiloUI(Sub() AbrirVenta().PrintValeVaso.Print())
        Assert.Contains("1 Vaso reciclable 50cc", Impresos(desde, 1).Single())
    End Sub
End Class
