' Runs a point-of-sale screen. Category buttons fill a panel with product buttons built from
' miArrayimagenes, and each product click adds a row to DataGridViewventa or increments one, while
' ActualizarTotal keeps TextBoxtotal equal to the sum of the Total column. A numeric keypad types
' a ticket number into TextBoxtkbus, and ButtonRecuperar uses it to reload that ticket's lines
' from trazas joined to productos, which also sets Tickettx. The Imprimirsincobrartodo handler
' prints the grid as a fixed-width receipt headed by Tickettx, with the total, its VAT split and
' cobradoTexo. The category reaches MostrarProductos only through the LaCateg field, so LaCateg
' must be set before it runs.
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class Venta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Untyped (Object) fields shared between handlers: LaCateg is written by the category buttons
    ''' and read by MostrarProductos, Tickettx is written by ButtonRecuperar and printed on the
    ''' receipt, cobradoTexo is printed under the totals, and elboton and elbotonCAT end up holding
    ''' the id and category of the last button MostrarProductos built.
    ''' </summary>
    Dim elboton, elbotonCAT, LaCateg, Tickettx, cobradoTexo

    Friend WithEvents DataGridViewventa As DataGridView
    Friend WithEvents TextBoxtkbus As TextBox
    Friend WithEvents Labelpanel As Label
    Friend WithEvents FlowLayoutPanelBEBIDAS As FlowLayoutPanel
    Friend WithEvents Cant As DataGridViewTextBoxColumn
    Friend WithEvents Producto As DataGridViewTextBoxColumn
    Friend WithEvents Precio As DataGridViewTextBoxColumn
    Friend WithEvents Total As DataGridViewTextBoxColumn
    Friend WithEvents Ticket As DataGridViewTextBoxColumn

    ''' <summary>
    ''' Buttons 19, 18 and 21 type 8, 9 and 0. The box is trimmed before each digit is appended, so
    ''' stray spaces never end up between digits.
    ''' </summary>
    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click
        TextBoxtkbus.Text = Trim(TextBoxtkbus.Text) & 8
    End Sub

    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        TextBoxtkbus.Text = Trim(TextBoxtkbus.Text) & 9
    End Sub

    Private Sub Button21_Click(sender As Object, e As EventArgs) Handles Button21.Click
        TextBoxtkbus.Text = Trim(TextBoxtkbus.Text) & 0
    End Sub

    Private Sub ButtonDigitoTicket_Click(sender As Object, e As EventArgs) Handles Button12.Click, Button13.Click, Button14.Click, Button17.Click, Button16.Click, Button15.Click, Button20.Click
        ' The button's text is its digit (1 to 7).
        TextBoxtkbus.Text = Trim(TextBoxtkbus.Text) & sender.Text
    End Sub

    Private Sub ButtonLimpTk_Click(sender As Object, e As EventArgs) Handles ButtonLimpTk.Click
        TextBoxtkbus.Text = ""
    End Sub

    ''' <summary>
    ''' Every row goes on this single page (HasMorePages is False). The layout relies on the
    ''' fixed-pitch Courier New font, so padded columns line up.
    ''' </summary>
    Private Sub Imprimirsincobrartodo_PrintPage(sender As Object, e As PrintPageEventArgs) Handles Imprimirsincobrartodo.PrintPage

        Dim productoLinea, precioLinea As Object
        Dim totalLinea As String
        Dim base As String
        Dim iva As String

        Dim x = 1.0!
        Dim lin As Single = 10  'espaciado que se le da las lineas

        ' When bEvento is 1, the header text starts at y = 90 below the logo; otherwise it starts
        ' at y = 65.
        If bEvento = 1 Then
            e.Graphics.DrawImage(My.Resources.feria2, 5, 5, 150, 75)
            lin = lin + 80
        Else
            e.Graphics.DrawImage(My.Resources.calrirelletras, 5, 5, 150, 75)
            lin = lin + 55
        End If
        'imprimo el texto
        e.Graphics.DrawString("Calle Ejemplo, 1", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("00000 Ciudad", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("Telef. 900000000", New Font("courier new", 10, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 30

        Dim cantLinea As Object
        Dim numero As String = Convert.ToString(Tickettx)

        'imprimo el texto
        If bEvento = 1 Then
            ' A ticket number of 123 prints as "Ticket-0000000123". Tickettx stays empty until
            ' ButtonRecuperar sets it.
            e.Graphics.DrawString("Ticket-" & numero.PadLeft(10, "0"c), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
            lin = lin + 20
        Else
            e.Graphics.DrawString("Ticket-" & numero.PadLeft(10, "0"c), New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
            lin = lin + 20
        End If
        'imprimo el texto
        e.Graphics.DrawString("Cant Producto            Precio     Total", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15

        Dim sumatotal As Double

        For Each row As DataGridViewRow In DataGridViewventa.Rows
            cantLinea = row.Cells("cant").Value
            ' Each loop from 0 to n adds n+1 characters. A Cant of "2" gets 3 trailing spaces,
            ' making the column 4 wide. Any value longer than the limit gets no padding and pushes
            ' the later columns right.
            Dim long1 As Integer = Len(Trim(row.Cells("cant").Value))
            long1 = 3 - long1
            For i = 0 To long1
                cantLinea = cantLinea & " "
            Next

            productoLinea = row.Cells("producto").Value
            ' Product names are padded to 21 characters: an 8-letter name gets 13 spaces.
            Dim long2 As Integer = Len(Trim(row.Cells("Producto").Value))
            long2 = (20 - long2)
            For i = 0 To long2
                productoLinea = productoLinea & " "
            Next

            precioLinea = row.Cells("precio").Value
            ' Precio is padded on the left to 5 characters, so "1.5" becomes two spaces plus
            ' "1.5".
            Dim long3 As Integer = Len(row.Cells("precio").Value)
            long3 = (4 - long3)
            For i = 0 To long3
                precioLinea = " " & precioLinea
            Next

            totalLinea = Format(row.Cells("total").Value, "0.00")
            ' Total is first rounded to two decimals and padded on the left to 9 characters:
            ' "3.00" gets 5 leading spaces.
            Dim long4 As Integer = Len(Format(row.Cells("total").Value, "0.00"))
            long4 = (8 - long4)
            For i = 0 To long4
                totalLinea = " " & totalLinea
            Next

            ' The padded, rounded text is converted back to a number here, so the receipt total is
            ' the sum of the totals as printed.
            sumatotal = sumatotal + totalLinea
            productoLinea = cantLinea & productoLinea & precioLinea & totalLinea

            'Imprimiendo todos los elementos
            e.Graphics.DrawString(productoLinea, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
            productoLinea = ""
            lin = lin + 15
        Next

        ' Prices are taken as including 10% VAT. A total of 11.00 gives a base of 10.00 and IVA of
        ' 1.00.
        base = Format(sumatotal / 1.1, "0.00")
        iva = Format(base * 0.1, "0.00")

        lin = lin + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("TOTAL          " & sumatotal & " €", New Font("courier new", 14, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("Base " & base & "      %IVA 10       IVA " & iva, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("------------------------------------------", New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString(cobradoTexo, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 30
        e.Graphics.DrawString(Date.Now, New Font("courier new", 7, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15

        e.Graphics.DrawString("    ¡ Gracias por su visita !", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 30
        e.Graphics.DrawString("         EDUCA TU TALENTO", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15
        e.Graphics.DrawString("          CIF: B00000000", New Font("courier new", 9, FontStyle.Bold), New SolidBrush(Color.Black), x, lin)
        lin = lin + 15

        e.HasMorePages = False
        sumatotal = 0  'reinicio la variable total a cero
        base = "0"
        iva = "0"
    End Sub

    Private Sub Abrir_Cajon_PrintPage(sender As Object, e As PrintPageEventArgs)

    End Sub

    ''' <summary>
    ''' Prints a new PrintDocument whose only page handler is Abrir_Cajon_PrintPage, which draws
    ''' nothing.
    ''' </summary>
    Private Sub ButtonAbircj_Click(sender As Object, e As EventArgs) Handles ButtonAbircj.Click
        Dim CajonDinero As New System.Drawing.Printing.PrintDocument
        AddHandler CajonDinero.PrintPage, AddressOf Abrir_Cajon_PrintPage
        CajonDinero.Print()
    End Sub

    Private Sub Buttoncafes_Click(sender As Object, e As EventArgs) Handles Buttoncafes.Click

        ' LiberarBotones has to run before Clear: Clear only detaches the buttons and would leave
        ' their fonts and thumbnails undisposed.
        LiberarBotones()
        FlowLayoutPanelBEBIDAS.Controls.Clear()
        Labelpanel.Text = "Cafes e infusiones"
        LaCateg = 7
        MostrarProductos()
    End Sub

    Private Sub ButtonPanelSalado_Click(sender As Object, e As EventArgs) Handles ButtonPanelSalado.Click
        LiberarBotones()
        FlowLayoutPanelBEBIDAS.Controls.Clear()
        Labelpanel.Text = "Salado"
        LaCateg = 2
        MostrarProductos()
    End Sub

    ' Disposes the panel's buttons with the font and picture that MostrarProductos gave each one.
    Private Sub LiberarBotones()
        ' The list is a copy because disposing a control removes it from the panel's Controls
        ' collection while the loop is still walking it. Every control here needs a
        ' BackgroundImage, as MostrarProductos gives each button one.
        For Each boton As Control In FlowLayoutPanelBEBIDAS.Controls.Cast(Of Control)().ToList()
            boton.Font.Dispose()
            boton.BackgroundImage.Dispose()
            boton.Dispose()
        Next
    End Sub

    ' A button with the picture and name of each product of category LaCateg.
    Private Sub MostrarProductos()
        ' Columns of miArrayimagenes as used here: 0 is the id (the button's Name), 1 holds the
        ' image bytes, 2 is the caption, 3 becomes the TabIndex and 4 is the category compared
        ' with LaCateg.
        For k = 0 To cuantasImagenes
            ' Only entries in category LaCateg whose column 5 is "1" get a button.
            If miArrayimagenes(k, 4) = LaCateg And miArrayimagenes(k, 5) = "1" Then
                Dim boton As New Button
                boton.TextAlign = ContentAlignment.BottomLeft
                boton.Font = New Font("Segoe UI", 6)
                boton.ForeColor = Color.Black
                boton.Text = miArrayimagenes(k, 2)
                boton.Name = miArrayimagenes(k, 0)
                boton.BackColor = Color.Transparent
                boton.Size = New System.Drawing.Size(95, 95)
                boton.FlatStyle = FlatStyle.Standard
                boton.BackgroundImageLayout = ImageLayout.Zoom
                elboton = miArrayimagenes(k, 0)
                elbotonCAT = miArrayimagenes(k, 4)
                boton.TabIndex = miArrayimagenes(k, 3)
                AddHandler boton.Click, AddressOf ButtonPanelbebidas_Click

                Dim imgBytes As Byte() = miArrayimagenes(k, 1)
                Dim ms As New MemoryStream(imgBytes)
                Dim img As Image = Image.FromStream(ms)
                ' The thumbnail is a separate 90x90 image, so the decoded picture and its stream
                ' can be disposed right after it is made.
                boton.BackgroundImage = img.GetThumbnailImage(90, 90, Nothing, System.IntPtr.Zero)
                img.Dispose()
                ms.Dispose()
                FlowLayoutPanelBEBIDAS.Controls.Add(boton)
            End If
        Next
    End Sub

    Private Sub ButtonSalir_Click(sender As Object, e As EventArgs) Handles ButtonSalir.Click
        ' The form is hidden, not closed, so the grid and the current sale are still there when it
        ' is shown again.
        MenuB.Show()
        Me.Hide()
    End Sub
    ''' <summary>
    ''' A product button of the panel, whose Name is the IDProducto. A product already on a row
    ''' without a ticket gets 1 more in Cant; any other gets a new row.
    ''' </summary>
    Private Sub ButtonPanelbebidas_Click(sender As Object, e As EventArgs)
        ' Rows reloaded by ButtonRecuperar carry a Ticket, so clicking their product starts a new
        ' row rather than changing a recorded line. For example, two clicks on a product at 1.50
        ' give one row with Cant 2 and Total 3.00.
        Dim idprod = sender.Name
        For Each fila As DataGridViewRow In DataGridViewventa.Rows
            If fila.Cells("idproducto").Value = idprod And fila.Cells("Ticket").Value Is Nothing Then
                fila.Cells("Cant").Value = fila.Cells("Cant").Value + 1
                fila.Cells("Total").Value = fila.Cells("Cant").Value * fila.Cells("Precio").Value
                ActualizarTotal()
                Exit Sub
            End If
        Next
        For k = 0 To cuantasImagenes - 1
            If miArrayimagenes(k, 0) = idprod Then
                ' Values go in column order Cant, Producto, Precio, Total, product id, Ticket,
                ' TZID slot and category. Column 3 fills both Precio and Total because Cant starts
                ' at 1. Ticket is left Nothing so that later clicks find this row.
                DataGridViewventa.Rows.Add(1, miArrayimagenes(k, 2), miArrayimagenes(k, 3), miArrayimagenes(k, 3), miArrayimagenes(k, 0), Nothing, Nothing, miArrayimagenes(k, 4))
                Exit For
            End If
        Next
        ActualizarTotal()
    End Sub

    ' TextBoxtotal shows the sum of the grid's Total column.
    Private Sub ActualizarTotal()
        Dim suma As Double
        For Each fila As DataGridViewRow In DataGridViewventa.Rows
            ' Cells holding Nothing add 0, so an empty grid shows "0.00".
            suma = suma + fila.Cells("Total").Value
        Next
        TextBoxtotal.Text = Format(suma, "0.00")
    End Sub
    ''' <summary>
    ''' Loads the trazas rows of the ticket typed in TextBoxtkbus into the emptied grid; only the
    ''' standing ones (TZEstado = 0) while "Recuperar solo pendientes" is ticked.
    ''' </summary>
    Private Sub ButtonRecuperar_Click(sender As Object, e As EventArgs) Handles ButtonRecuperar.Click
        If Trim(TextBoxtkbus.Text) = "" Then
            MsgBox("Escribe el número de ticket", vbCritical)
            Exit Sub
        End If
        Dim CommandTicket As New SqlCommand("select t.TZCantidad, p.Nombre, t.TZPrecio, t.TZTotal, t.TZIDProducto, t.TZTicket, t.TZID, p.IDCategoria
            from trazas t inner join productos p on p.IDProducto = t.TZIDProducto
            where t.TZTicket = @ticket and t.TZEstado <= @estado order by t.TZID", ConexionCalrirel)
        CommandTicket.Parameters.AddWithValue("@ticket", Trim(TextBoxtkbus.Text))
        ' Because the filter is "<=", an unticked box loads lines in state 0 and state 1.
        CommandTicket.Parameters.AddWithValue("@estado", If(CheckBoxSoloPend.Checked, 0, 1))
        Dim DataTableTicket As New DataTable
        Try
            Dim DataAdapterTicket As New SqlDataAdapter(CommandTicket)
            ' Fill opens and closes ConexionCalrirel itself when the connection is closed. On
            ' failure the grid is left as it was.
            DataAdapterTicket.Fill(DataTableTicket)
        Catch ex As Exception
            MsgBox("No se ha podido recuperar el ticket" & vbLf & ex.Message, vbCritical)
            Exit Sub
        End Try
        If DataTableTicket.Rows.Count = 0 Then
            MsgBox("No hay líneas que recuperar del ticket " & Trim(TextBoxtkbus.Text), vbCritical)
            Exit Sub
        End If
        ' The grid is cleared only after lines were found, so a wrong ticket number keeps the
        ' current sale.
        DataGridViewventa.Rows.Clear()
        For Each traza As DataRow In DataTableTicket.Rows
            DataGridViewventa.Rows.Add(traza("TZCantidad"), traza("Nombre"), traza("TZPrecio"), traza("TZTotal"), traza("TZIDProducto"), traza("TZTicket"), traza("TZID"), traza("IDCategoria"))
        Next
        ActualizarTotal()
        ' Every row shares the requested ticket, so row 0 is enough to set the number the receipt
        ' prints.
        Tickettx = DataTableTicket.Rows(0)("TZTicket")
    End Sub

    Private Sub ButtonLimpGrid_Click(sender As Object, e As EventArgs) Handles ButtonLimpGrid.Click
        DataGridViewventa.Rows.Clear()
        TextBoxtotal.Text = "0"
    End Sub
End Class
