Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Public Class Acceso
    ''' <summary>
    ''' Field shared by every handler, replaced in Acceso_Load by whichever connection that method
    ''' tries to open, so all later queries run over that one connection.
    ''' </summary>
    Dim ConexionCalrirel As New SqlConnection(CadenaConexionCalrirel)
    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Labelvr.Text = VERSIONbt
        Dim sHostName As String = Dns.GetHostName()
        Dim sIPAddress As String = Dns.GetHostByName(sHostName).AddressList(0).ToString()
        ' Both connections are built up front, but only the one picked by the Yes/No answer is
        ' ever opened and kept.
        Dim ConexionCalrirelLOCAL As New SqlConnection(CadenaConexionCalrirelLC)
        Dim ConexionCalrirelweb As New SqlConnection(CadenaConexionCalrirel)
        Dim msg As String = "¿Quieres conectarte a la BBDD local?"
        Dim Contestacion As MsgBoxResult = MsgBox(msg, MsgBoxStyle.YesNo)
        If Contestacion = vbYes Then
            ' An unreachable server leaves the connection closed, and the check below tells so.
            Try
                ConexionCalrirelweb.Open()
            Catch ex As Exception
            End Try
            ' Assigned even if Open failed; the state check after the If decides whether the form
            ' stays.
            ConexionCalrirel = ConexionCalrirelweb
            ' The shared connection string is rewritten to match the chosen branch.
            CadenaConexionCalrirel = "Data Source=sqlhost.example\CALRIRELLOCAL;initial catalog=Calrireleventos;Integrated Security=true;Connection Timeout=2"
        Else
            Try
                ConexionCalrirelLOCAL.Open()
            Catch ex As Exception
            End Try
            ConexionCalrirel = ConexionCalrirelLOCAL
            CadenaConexionCalrirel = CadenaConexionCalrirelLC
        End If

        ' With neither attempt open, the form closes instead of showing a login that could not
        ' query anything.
        If ConexionCalrirel.State <> ConnectionState.Open Then
            MsgBox("No se ha podido conectar al servidor por internet ni por lan", MsgBoxStyle.Critical)
            Me.Cursor = Cursors.Default
            Me.Close()
        Else
        End If
    End Sub


    ''' <summary>
    ''' Logs the user in, records the access, opens MenuB, and then loads the product catalogue into
    ''' the shared image array.
    ''' </summary>
    Private Sub Buttonentrar_Click(sender As Object, e As EventArgs) Handles Buttonentrar.Click
        Application.DoEvents()
        Me.Cursor = Cursors.WaitCursor
        ' Only the password box is checked here; an empty user name just finds no row below.
        If TextBoxpass.Text = Nothing Then
            Me.Cursor = Cursors.Default
            MsgBox("ESCRIBE EL NOMBRE DE USUARIO")
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        Dim estadoconexion As ConnectionState
        Try
            estadoconexion = ConexionCalrirel.State
            Debug.WriteLine(estadoconexion)

            ' A closed connection shows an error and stops, so nothing below runs without a live
            ' connection.
            If ConexionCalrirel.State = ConnectionState.Open Then
                Dim CommandTrabajador As New SqlCommand("select [IDTrabajador] ,[Trabajador],[Nivel],[Activo],[Telefono],[Email],[Usuario],[Pass]
                    FROM Trabajadores where Usuario = @usuario", ConexionCalrirel)
                ' The user name is trimmed, so "ana " looks up "ana".
                CommandTrabajador.Parameters.AddWithValue("@usuario", Trim(TextBoxanom.Text))

                Dim DataAdapterTrabajador = New SqlDataAdapter(CommandTrabajador)
                Dim DataTableTrabajador = New DataTable()
                DataAdapterTrabajador.Fill(DataTableTrabajador)
                ' With no matching user the table is empty, Rows(0) throws, and the Catch below
                ' reports the user as not found; with several matches only the first row is used.
                accpass = Convert.ToString(DataTableTrabajador.Rows(0)("PASS"))
                accniveltra = Convert.ToString(DataTableTrabajador.Rows(0)("Nivel"))
                accnomtra = Convert.ToString(DataTableTrabajador.Rows(0)("Trabajador"))
                accidtra = Convert.ToString(DataTableTrabajador.Rows(0)("IDTrabajador"))
                accactvo = Convert.ToString(DataTableTrabajador.Rows(0)("Activo"))
                acctelefono = Convert.ToString(DataTableTrabajador.Rows(0)("Telefono"))
                accusuario = Convert.ToString(DataTableTrabajador.Rows(0)("Usuario"))
                accemail = Convert.ToString(DataTableTrabajador.Rows(0)("Email"))

                ' The stored password is trimmed but the typed one is not, so a stored "abc  "
                ' matches "abc" while a typed "abc " fails.
                If TextBoxpass.Text <> Trim(accpass) Then
                    MsgBox("CONTRASEÑA INCORRECTA", MsgBoxStyle.Critical)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
                ' One ControlAcceso row per successful login, holding the worker id, current time
                ' and program version.
                Dim CommandAcceso As New SqlCommand("INSERT INTO ControlAcceso (CAIDTrabajador,CAFecha,CAVersion) 
                        VALUES (@idtra,@fecha,@version)", ConexionCalrirel)
                CommandAcceso.Parameters.AddWithValue("@idtra", accidtra)
                CommandAcceso.Parameters.AddWithValue("@fecha", Date.Now)
                CommandAcceso.Parameters.AddWithValue("@version", VERSIONbt)

                Dim DataAdapterAcceso = New SqlDataAdapter(CommandAcceso)
                Dim DataTableAcceso = New DataTable()
                ' Fill runs the INSERT; the table stays empty because the statement returns no
                ' rows.
                DataAdapterAcceso.Fill(DataTableAcceso)
                Me.Hide()


                ' The menu is shown before the catalogue loads, and the product query still runs
                ' afterward in this same handler.
                MenuB.Show()
            Else
                MsgBox("No se ha podido conectar al servidor", MsgBoxStyle.Critical)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            MsgBox("No se puede encontrar el usuario: " & TextBoxanom.Text)
            Me.Cursor = Cursors.Default
            Me.ActiveControl = TextBoxanom
            Exit Sub
        End Try
        Dim CommandProductos As New SqlCommand("select imagen,IDProducto,Nombre,Precio,IDCategoria,EnUso,ConCombinado from productos 
                order by nombre", ConexionCalrirel)
        Dim DataAdapterProductos = New SqlDataAdapter(CommandProductos)
        Dim DataTableProductos = New DataTable()
        ' Longer timeout than the default, since the query returns every product with its image.
        CommandProductos.CommandTimeout = 100
        Try
            DataAdapterProductos.Fill(DataTableProductos)
        Catch ex As Exception
            MsgBox("No se ha podido obtener los productos disponibles" & vbLf & ex.Message, MsgBoxStyle.Critical)
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try
        cuantasImagenes = DataTableProductos.Rows.Count
        ' Each product fills one row of seven columns, in the order ID, image, name, price,
        ' category, in-use flag and combined flag; with 3 products, rows 0 to 2 are written and
        ' cuantasImagenes is 3.
        For ima As Integer = 0 To DataTableProductos.Rows.Count - 1
            miArrayimagenes(ima, 0) = DataTableProductos.Rows(ima)("IDProducto")
            miArrayimagenes(ima, 1) = DataTableProductos.Rows(ima)("Imagen")
            miArrayimagenes(ima, 2) = DataTableProductos.Rows(ima)("Nombre")
            miArrayimagenes(ima, 3) = DataTableProductos.Rows(ima)("Precio")
            miArrayimagenes(ima, 4) = DataTableProductos.Rows(ima)("IDCategoria")
            miArrayimagenes(ima, 5) = DataTableProductos.Rows(ima)("EnUso")
            miArrayimagenes(ima, 6) = DataTableProductos.Rows(ima)("ConCombinado")
        Next
        Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub TextBoxanom_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBoxanom.KeyPress
        ' Enter in an empty user box does nothing, so focus only moves on once a name is typed.
        If TextBoxanom.Text = Nothing Then
            Exit Sub
        End If
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            e.Handled = True
            Me.ActiveControl = TextBoxpass
        End If
    End Sub

    Private Sub TextBoxpass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBoxpass.KeyPress
        If TextBoxpass.Text = Nothing Then
            Exit Sub
        End If
        ' Enter moves focus to the login button rather than clicking it.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            e.Handled = True
            Me.ActiveControl = Buttonentrar
        End If
    End Sub


    Private Sub Buttonsalir_Click(sender As Object, e As EventArgs) Handles Buttonsalir.Click
        ' Disposing the form before Application.Exit ends the program from the login screen.
        Me.Dispose()
        Application.Exit()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click

    End Sub
End Class
