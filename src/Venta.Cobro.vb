' Charges a sale, works out change for cash payments, cancels a charged ticket and draws the
' printed receipts for the sale form. Cobrar is the hub. The cash button (Buttonlimp) and the card
' button call it with a payment text, and it writes one trazas row per unticketed grid row under a
' new ticket number. It then stores that number in Tickettx and the text in cobradoTexo, which the
' PrintPage handlers read when it starts printing. The cash keypad and the one-euro button both
' derive the change shown in TextBoxdev from TextBoxtotal, and the grid's Ticket, TZID and CATID
' cells tie each row to its stored trace and to the food-only invoice.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Partial Public Class Venta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared by Cobrar and Button1_Click and never opened here; SqlDataAdapter.Fill opens a closed
    ''' connection for the call and closes it again.
    ''' </summary>
    Dim ConexionCalrirel As New SqlConnection(CadenaConexionCalrirel)

    ''' <summary>
    ''' Untyped, so it starts as Nothing; Nothing + 1 gives 1, so the first Buttonm1 click counts
    ''' one euro without explicit initialisation.
    ''' </summary>
    Dim Entregado

    ''' <summary>
    ''' Holds the amount due; its text is converted to Double whenever change is computed, so it
    ''' must hold a number.
    ''' </summary>
    Friend WithEvents TextBoxtotal As TextBox
    Friend WithEvents CATID As DataGridViewTextBoxColumn
    ''' <summary>
    ''' Filled digit by digit by the keypad buttons; each change recomputes the change through
    ''' TextBoxEntregado_TextChanged.
    ''' </summary>
    Friend WithEvents TextBoxEntregado As TextBox
    ''' <summary>
    ''' Receives the change from both the keypad path and the one-euro path, so whichever ran last
    ''' is shown.
    ''' </summary>
    Friend WithEvents TextBoxdev As TextBox
    ''' <summary>
    ''' Shows the running count of whole euros added with Buttonm1, kept apart from the keypad text.
    ''' </summary>
    Friend WithEvents TextBoxent As TextBox

    ''' <summary>
    ''' Draws a fixed single-line return ticket for one 50cc cup at 1 euro, using the same header,
    ''' ticket number and payment text as the invoices.
    ''' </summary>
    Private Sub PrintValeVaso_PrintPage(sender As Object, e As PrintPageEventArgs) Handles PrintValeVaso.PrintPage
        Dim x As Single = 1
        Dim top As Single = 10


        ' bEvento = 1 picks the event logo; both images are drawn 75 high from y=5, but the header
        ' then starts at y=90 in that case and at y=65 otherwise.
        If bEvento = 1 Then
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.feria2, 5, 5, 150, 75)
            top = top + 80
        Else
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.calrirelletras, 5, 5, 150, 75)
            top = top + 55
        End If

        'Cabecera
        e.Graphics.DrawString("Calle Ejemplo, 1", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("00000 Localidad", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Telef. 900000000", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Numero de ticket
        top = top + 30
        ' Tickettx is set by Cobrar before printing, so this is the number just charged; 57 prints
        ' as 0000000057 after PadLeft.
        Dim numero = Convert.ToString(Tickettx)
        If bEvento = 1 Then
            e.Graphics.DrawString("Ticket devolución BE-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        Else
            e.Graphics.DrawString("Ticket devolución BK-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        End If

        'Cabecera detalle
        e.Graphics.DrawString("Cant Producto                             ", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("1 Vaso reciclable 50cc          1 Euro          ", New Font("courier new", 8, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Texto informativo
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Para la devolución del vaso hay que ", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Presentar este ticket + vaso ", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Pagado efectivo/tarjeta
        top = top + 15
        ' Payment text ("Pagado en efectivo" or "Pagado con tarjeta") chosen by the button that
        ' called Cobrar.
        e.Graphics.DrawString(cobradoTexo, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Fecha
        top = top + 30
        ' The date and time is converted to text with the current culture's default format.
        e.Graphics.DrawString(Date.Now, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Valido solo 1,2 3 de julio del 2022", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("    ¡ Gracias por su visita !", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        'CIF
        top = top + 15
        e.Graphics.DrawString("         EMPRESA EJEMPLO", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 30
        e.Graphics.DrawString("          CIF: B00000000", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15

        ' Everything fits on one page by assumption; lines drawn below the page edge are clipped
        ' rather than carried over.
        e.HasMorePages = False
    End Sub
    ''' <summary>
    ''' Prints the simplified invoice for food only: same layout as Printsincomida, but only grid
    ''' rows whose CATID is 2 are listed and totalled, and it adds the validity line.
    ''' </summary>
    Private Sub Printcomida_PrintPage(sender As Object, e As PrintPageEventArgs) Handles Printcomida.PrintPage
        Dim x As Single = 1
        Dim top As Single = 10

        If bEvento = 1 Then
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.feria2, 5, 5, 150, 75)
            top = top + 80
        Else
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.calrirelletras, 5, 5, 150, 75)
            top = top + 55
        End If

        'Cabecera
        e.Graphics.DrawString("Calle Ejemplo, 1", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("00000 Localidad", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Telef. 900000000", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Numero de ticket
        top = top + 30
        Dim numero = Convert.ToString(Tickettx)
        If bEvento = 1 Then
            e.Graphics.DrawString("Factura simplificada BE-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        Else
            e.Graphics.DrawString("Factura simplificada BK-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        End If

        'Cabecera detalle
        e.Graphics.DrawString("Cant Producto            Precio     Total", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        'detalle 
        Dim cantLinea
        Dim productoLinea
        Dim precioLinea
        Dim totalLinea As String
        Dim sumatotal As Double
        For Each row As DataGridViewRow In DataGridViewventa.Rows
            ' Only rows of category 2 go on this invoice; Cobrar starts it only when at least one
            ' such row exists.
            If row.Cells("CATID").Value = 2 Then
                cantLinea = row.Cells("cant").Value
                'Ajustar ancho de cantidades
                Dim long1 = Len(Trim(row.Cells("cant").Value))
                ' For i = 0 To n runs n + 1 times, so a quantity "2" (length 1) gets 3 spaces and
                ' the column is 4 characters wide; lengths of 3 or more get one space or none.
                long1 = (3 - long1)
                For i = 0 To long1
                    cantLinea = cantLinea & " "
                Next

                productoLinea = row.Cells("producto").Value
                'Ajustar ancho de producto
                Dim long2 = Len(Trim(row.Cells("Producto").Value))
                ' Same rule with width 21: a 5-letter product gets 16 spaces. The length is
                ' measured on the trimmed text but the untrimmed value is padded, so trailing
                ' spaces in the cell widen the column.
                long2 = (20 - long2)
                For i = 0 To long2
                    productoLinea = productoLinea & " "
                Next

                precioLinea = row.Cells("precio").Value
                Dim long3 = Len(row.Cells("precio").Value)
                ' Price is right-aligned in 5 characters with leading spaces: "2,5" (length 3)
                ' gets 2 spaces; its length is taken without Trim.
                long3 = (4 - long3)
                'Ajustar ancho de precio
                For i = 0 To long3
                    precioLinea = " " & precioLinea
                Next

                totalLinea = (Format(row.Cells("total").Value, "0.00"))
                Dim long4 = Len(Format(row.Cells("total").Value, "0.00"))
                ' Total is formatted to two decimals and right-aligned in 9 characters: "12,50"
                ' (length 5) gets 4 leading spaces.
                long4 = (8 - long4)
                'Ajustar ancho de total
                For i = 0 To long4
                    totalLinea = " " & totalLinea
                Next
                ' The padded total text is converted back to a number when added, so the sum adds
                ' each line's two-decimal total.
                sumatotal = sumatotal + totalLinea

                'componemos la linea
                productoLinea = cantLinea & productoLinea & precioLinea & totalLinea
                e.Graphics.DrawString(productoLinea, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
                productoLinea = ""
                top = top + 15

            End If
        Next

        'Formulamos la base y el 10% de iva teniendo en cuanto qu eel precio (total) incluye iva 

        Dim base = Format(sumatotal / 1.1, "0.00")
        ' The total includes 10% VAT, so the base is total / 1.1 and VAT is 10% of the rounded
        ' base: 12.50 gives base 11.36 and VAT 1.14, which add back to 12.50. Base is a formatted
        ' string that is converted back to a number here.
        Dim iva = Format(base * 0.1, "0.00")

        'Imprimimos tabla iva y total factura
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        ' The sum is printed without the 0.00 format, so 12.50 shows with one decimal and a whole
        ' total shows none.
        e.Graphics.DrawString("TOTAL          " & sumatotal & " €", New Font("courier new", 14, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Base " & base & "      %IVA 10       IVA " & iva, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        '--
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        'Pagado efectivo/tarjeta
        top = top + 15
        e.Graphics.DrawString(cobradoTexo, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Fecha
        top = top + 30
        e.Graphics.DrawString(Date.Now, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Despedida
        top = top + 15
        e.Graphics.DrawString("Valido solo 1,2 3 de julio del 2022", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        top = top + 15
        e.Graphics.DrawString("    ¡ Gracias por su visita !", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        'CIF
        top = top + 30
        e.Graphics.DrawString("         EMPRESA EJEMPLO", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("          CIF: B00000000", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        top = top + 15

        e.HasMorePages = False

        'Reseteo variables del ticket
        sumatotal = 0
        base = 0
        iva = 0
    End Sub
    ''' <summary>
    ''' Prints the full simplified invoice for every row in the grid, with the same column widths,
    ''' sum and VAT split as Printcomida, but without the validity line.
    ''' </summary>
    Private Sub Printsincomida_PrintPage(sender As Object, e As PrintPageEventArgs) Handles Printsincomida.PrintPage
        Dim x As Single = 1
        Dim top As Single = 10

        If bEvento = 1 Then
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.feria2, 5, 5, 150, 75)
            top = top + 80
        Else
            'PRINCIPAL
            e.Graphics.DrawImage(My.Resources.calrirelletras, 5, 5, 150, 75)
            top = top + 55
        End If

        'Cabecera
        e.Graphics.DrawString("Calle Ejemplo, 1", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("00000 Localidad", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Telef. 900000000", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Numero de ticket
        top = top + 30
        Dim numero = Convert.ToString(Tickettx)
        If bEvento = 1 Then
            e.Graphics.DrawString("Factura simplificada BE-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        Else
            e.Graphics.DrawString("Factura simplificada BK-" & numero.PadLeft(10, "0"), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            top = top + 20
        End If

        'Cabecera detalle
        e.Graphics.DrawString("Cant Producto            Precio     Total", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        'detalle 
        Dim cantLinea
        Dim productoLinea
        Dim precioLinea
        Dim totalLinea As String
        Dim sumatotal As Double
        ' No category filter here, so food rows appear both on this invoice and on the separate
        ' food invoice.
        For Each row As DataGridViewRow In DataGridViewventa.Rows
            cantLinea = row.Cells("cant").Value
            'Ajustar ancho de cantidades
            Dim long1 = Len(Trim(row.Cells("cant").Value))
            long1 = (3 - long1)
            For i = 0 To long1
                cantLinea = cantLinea & " "
            Next

            productoLinea = row.Cells("producto").Value
            'Ajustar ancho de producto
            Dim long2 = Len(Trim(row.Cells("Producto").Value))
            long2 = (20 - long2)
            For i = 0 To long2
                productoLinea = productoLinea & " "
            Next

            precioLinea = row.Cells("precio").Value
            Dim long3 = Len(row.Cells("precio").Value)
            long3 = (4 - long3)
            'Ajustar ancho de precio
            For i = 0 To long3
                precioLinea = " " & precioLinea
            Next

            totalLinea = (Format(row.Cells("total").Value, "0.00"))
            Dim long4 = Len(Format(row.Cells("total").Value, "0.00"))
            long4 = (8 - long4)
            'Ajustar ancho de total
            For i = 0 To long4
                totalLinea = " " & totalLinea
            Next
            ' Same conversion of the padded total text back to a number as on the food invoice.
            sumatotal = sumatotal + totalLinea

            'componemos la linea
            productoLinea = cantLinea & productoLinea & precioLinea & totalLinea
            e.Graphics.DrawString(productoLinea, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
            productoLinea = ""
            top = top + 15
        Next

        'Formulamos la base y el 10% de iva teniendo en cuanto qu eel precio (total) incluye iva 

        Dim base = Format(sumatotal / 1.1, "0.00")
        ' Same VAT split as the food invoice: an 11.00 total gives base 10.00 and VAT 1.00.
        Dim iva = Format(base * 0.1, "0.00")

        'Imprimimos tabla iva y total factura
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("TOTAL          " & sumatotal & " €", New Font("courier new", 14, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("Base " & base & "      %IVA 10       IVA " & iva, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        '--
        top = top + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        'Pagado efectivo/tarjeta
        top = top + 15
        e.Graphics.DrawString(cobradoTexo, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Fecha
        top = top + 30
        e.Graphics.DrawString(Date.Now, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        'Despedida
        top = top + 15
        e.Graphics.DrawString("    ¡ Gracias por su visita !", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        'CIF
        top = top + 30
        e.Graphics.DrawString("         EMPRESA EJEMPLO", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)
        top = top + 15
        e.Graphics.DrawString("          CIF: B00000000", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, top)

        top = top + 15

        e.HasMorePages = False

        'Reseteo variables del ticket
        sumatotal = 0
        base = 0
        iva = 0
    End Sub
    ''' <summary>
    ''' Cancels a charged ticket by marking all of its trazas rows with TZEstado = 1 and a reason
    ''' typed by the user; the grid rows themselves are left as they are.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim Ticketcobrado = "0"
        For Each row As DataGridViewRow In DataGridViewventa.Rows
            ' The loop keeps overwriting, so the ticket taken is the one on the last row in grid
            ' order whose Ticket is non-zero.
            If row.Cells("Ticket").Value <> 0 Then
                Ticketcobrado = row.Cells("Ticket").Value
            End If
        Next

        ' Or evaluates both comparisons; either one being true means there is nothing to cancel.
        If Ticketcobrado = 0 Or Ticketcobrado = "" Then
            MsgBox("No hay ticket para cancelar", vbCritical)
            Cursor = Cursors.Default
            Exit Sub
        End If

        Dim textomsg = "¿Quieres" & " cancelar el ticket: " & Ticketcobrado & "?"
        Dim anular = MsgBox(textomsg, vbYesNo)
        If anular = vbNo Then
            Exit Sub
        End If

        'PEDIMOS EL MOTIVO DE LA ANULACION
        Dim motanul = InputBox("Escribe el motivo de la cancelación")
        ' An empty reason, or pressing Cancel in the InputBox (which also returns an empty
        ' string), stops the cancellation before anything is written.
        If motanul = "" Then
            MsgBox("No se ha escrito el motivo de la cancelación del ticket", vbCritical)
            Exit Sub
        End If

        'UPDATE DE LA TRAZA
        Dim CommandTraza As New SqlCommand("update trazas set TZEstado = 1, TZMotivo = @motivo where TZTicket = @ticket", ConexionCalrirel)
        CommandTraza.Parameters.AddWithValue("@motivo", motanul)
        CommandTraza.Parameters.AddWithValue("@ticket", Ticketcobrado)
        Dim DataAdapterTraza As New SqlDataAdapter(CommandTraza)
        Dim DataTableTraza As New DataTable
        CommandTraza.CommandTimeout = 100
        Try
            ' Fill is used only to run the update; the table stays empty and any database error
            ' ends in the message below.
            DataAdapterTraza.Fill(DataTableTraza)
        Catch ex As Exception
            MsgBox("No se ha podido cancelar el ticket", vbCritical)
        End Try

    End Sub
    ''' <summary>
    ''' Counts cash one euro per click and shows the change as counted minus total: with a total of
    ''' 3.50, three clicks show -0,50 or -0.50 depending on the culture's decimal separator.
    ''' </summary>
    Private Sub Buttonm1_Click(sender As Object, e As EventArgs) Handles Buttonm1.Click
        Entregado = Entregado + 1
        TextBoxent.Text = Entregado
        Dim total1 As Double = TextBoxtotal.Text
        TextBoxdev.Text = Format(Entregado - total1, "0.00")
    End Sub
    ''' <summary>
    ''' Recomputes the change from the keypad text: empty text shows 0, otherwise points become
    ''' commas before a culture-dependent conversion to Double.
    ''' </summary>
    Private Sub TextBoxEntregado_TextChanged(sender As Object, e As EventArgs) Handles TextBoxEntregado.TextChanged

        Try
            If TextBoxEntregado.Text = "" Then
                TextBoxdev.Text = "0"
                Exit Sub
            End If
            Dim ent = Replace(TextBoxEntregado.Text, ".", ",")
            ' Text that does not convert throws, and the empty Catch leaves the last change value
            ' on screen.
            Dim entreg As Double = ent

            ' A non-numeric total also lands in the empty Catch, so no change is shown.
            Dim tot As Double = TextBoxtotal.Text
            TextBoxdev.Text = Format(entreg - tot, "0.00")

        Catch ex As Exception
        End Try

    End Sub
    Private Sub Buttond1_Click(sender As Object, e As EventArgs) Handles Buttond1.Click
        ' Appending a digit raises TextChanged, which recomputes the change immediately; the other
        ' digit buttons follow the same pattern.
        TextBoxEntregado.Text = TextBoxEntregado.Text & "1"
    End Sub
    Private Sub Buttond2_Click(sender As Object, e As EventArgs) Handles Buttond2.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text & "2"
    End Sub
    Private Sub Buttond3_Click(sender As Object, e As EventArgs) Handles Buttond3.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text & "3"
    End Sub
    Private Sub Buttond4_Click(sender As Object, e As EventArgs) Handles Buttond4.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text & "4"
    End Sub
    Private Sub Buttond5_Click(sender As Object, e As EventArgs) Handles Buttond5.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text & "5"
    End Sub
    Private Sub Buttond6_Click(sender As Object, e As EventArgs) Handles Buttond6.Click
        TextBoxEntregado.Text = TextBoxEntregado.Text & "6"
    End Sub

    ''' <summary>
    ''' Shows the cash controls, with the cash handed over empty.
    ''' </summary>
    Private Sub Buttonefectivo_Click(sender As Object, e As EventArgs) Handles Buttonefectivo.Click
        ' The clear is called directly, so any amount left from an earlier sale is dropped before
        ' new cash is counted.
        ControlesEfectivo(True)
        Buttonliment_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Shows or hides the whole cash panel at once: labels, amount boxes, the keypad, the one-euro
    ''' button and the clear and charge buttons.
    ''' </summary>
    Private Sub ControlesEfectivo(visibles As Boolean)
        For Each control As Control In {Labelent, TextBoxEntregado, TextBoxent, Labeldev, TextBoxdev, Buttond0, Buttond1, Buttond2, Buttond3, Buttond4,
                                         Buttond5, Buttond6, Buttond7, Buttond8, Buttond9, Buttondcoma, Buttonm1, Buttonliment, Buttonlimp}
            control.Visible = visibles
        Next
    End Sub
    ''' <summary>
    ''' Resets both entry paths; Entregado back to Nothing means the next Buttonm1 click starts
    ''' again at 1.
    ''' </summary>
    Private Sub Buttonliment_Click(sender As Object, e As EventArgs) Handles Buttonliment.Click
        TextBoxEntregado.Text = ""
        Entregado = Nothing
        TextBoxent.Text = ""
        TextBoxdev.Text = "0"
    End Sub
    Private Sub Buttonlimp_Click(sender As Object, e As EventArgs) Handles Buttonlimp.Click
        ' The cash panel is hidden only when the charge succeeded, so after a failure the amounts
        ' stay on screen for another try.
        If Cobrar("Pagado en efectivo") Then ControlesEfectivo(False)
    End Sub
    ''' <summary>
    ''' Card payment charges directly; the cash panel's visibility is not touched.
    ''' </summary>
    Private Sub Buttontarjeta_Click(sender As Object, e As EventArgs) Handles Buttontarjeta.Click
        Cobrar("Pagado con tarjeta")
    End Sub
    ''' <summary>
    ''' Charges the grid rows that have no ticket yet under the next ticket number (the largest
    ''' TZTicket plus 1): one trazas row each, whose ticket and TZID go back into the row. While
    ''' "Imprimir ticket" is ticked the sale is printed, and its food (CATID 2) on its own invoice.
    ''' </summary>
    Private Function Cobrar(pago As String) As Boolean
        ' A row counts as pending when its Ticket cell is Nothing; rows already charged keep their
        ' number and are skipped.
        Dim filas = DataGridViewventa.Rows.Cast(Of DataGridViewRow)().Where(Function(fila) fila.Cells("Ticket").Value Is Nothing).ToList()
        If filas.Count = 0 Then
            MsgBox("No hay productos que cobrar", vbCritical)
            Return False
        End If
        Dim ticketnuevo
        Try
            ' Reads the next number once, before any insert: with tickets up to 41 it returns 42,
            ' and with an empty table 1.
            Dim CommandTicket As New SqlCommand("select coalesce(max(TZTicket), 0) + 1 as Siguiente from trazas", ConexionCalrirel)
            Dim DataTableTicket As New DataTable
            Dim DataAdapterTicket As New SqlDataAdapter(CommandTicket)
            DataAdapterTicket.Fill(DataTableTicket)
            ticketnuevo = DataTableTicket.Rows(0)("Siguiente")
            For Each fila In filas
                ' Insert and select run as one batch on one command, so Fill returns the select's
                ' result, the largest TZID stored under this ticket.
                Dim CommandTraza As New SqlCommand("insert into trazas (TZTicket, TZIDProducto, TZCantidad, TZPrecio, TZTotal, TZIDTrabajador, TZFecha, TZEstado)
                    values (@ticket, @idproducto, @cantidad, @precio, @total, @idtra, @fecha, 0);
                    select max(TZID) as TZID from trazas where TZTicket = @ticket", ConexionCalrirel)
                CommandTraza.Parameters.AddWithValue("@ticket", ticketnuevo)
                CommandTraza.Parameters.AddWithValue("@idproducto", fila.Cells("idproducto").Value)
                CommandTraza.Parameters.AddWithValue("@cantidad", fila.Cells("Cant").Value)
                CommandTraza.Parameters.AddWithValue("@precio", fila.Cells("Precio").Value)
                CommandTraza.Parameters.AddWithValue("@total", fila.Cells("Total").Value)
                CommandTraza.Parameters.AddWithValue("@idtra", accidtra)
                CommandTraza.Parameters.AddWithValue("@fecha", Date.Now)
                Dim DataTableTraza As New DataTable
                Dim DataAdapterTraza As New SqlDataAdapter(CommandTraza)
                DataAdapterTraza.Fill(DataTableTraza)
                ' Each row gets its ticket and TZID right after its own insert, so if a later
                ' insert fails, the rows already stored stay marked and a retry charges only the
                ' rest under a fresh number.
                fila.Cells("Ticket").Value = ticketnuevo
                fila.Cells("TZID").Value = DataTableTraza.Rows(0)("TZID")
            Next
        Catch ex As Exception
            MsgBox("No se ha podido cobrar el ticket" & vbLf & ex.Message, vbCritical)
            Return False
        End Try

        ' These shared values must be set before Print, because the PrintPage handlers read them
        ' while drawing.
        Tickettx = ticketnuevo
        cobradoTexo = pago
        If CheckBoximptk.Checked Then
            Printsincomida.Print()
            ' The test covers every grid row, including rows charged earlier, so any category-2
            ' row on screen triggers the food invoice.
            If DataGridViewventa.Rows.Cast(Of DataGridViewRow)().Any(Function(fila) fila.Cells("CATID").Value = 2) Then
                Printcomida.Print()
            End If
        End If
        ' Success does not depend on printing; an unticked "Imprimir ticket" still returns True.
        Return True
    End Function
    ''' <summary>
    ''' Starts the Imprimirsincobrartodo print job; nothing is charged or written to the database
    ''' here.
    ''' </summary>
    Private Sub ButtonImprimir_Click(sender As Object, e As EventArgs) Handles ButtonImprimir.Click
        Imprimirsincobrartodo.Print()
    End Sub

End Class
