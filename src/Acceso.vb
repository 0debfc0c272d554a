Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Public Class Acceso
    Dim ConexionCalrirel As New SqlConnection(CadenaConexionCalrirel)
    Private Sub Acceso_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Labelvr.Text = VERSIONbt
        Dim sHostName As String = Dns.GetHostName()
        Dim sIPAddress As String = Dns.GetHostByName(sHostName).AddressList(0).ToString()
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
            ConexionCalrirel = ConexionCalrirelweb
            CadenaConexionCalrirel = "Data Source=sqlhost.example\CALRIRELLOCAL;initial catalog=Calrireleventos;Integrated Security=true;Connection Timeout=2"
        Else
            Try
                ConexionCalrirelLOCAL.Open()
            Catch ex As Exception
            End Try
            ConexionCalrirel = ConexionCalrirelLOCAL
            CadenaConexionCalrirel = CadenaConexionCalrirelLC
        End If

        If ConexionCalrirel.State <> ConnectionState.Open Then
            MsgBox("No se ha podido conectar al servidor por internet ni por lan", MsgBoxStyle.Critical)
            Me.Cursor = Cursors.Default
            Me.Close()
        Else
        End If
    End Sub


    Private Sub Buttonentrar_Click(sender As Object, e As EventArgs) Handles Buttonentrar.Click
        Application.DoEvents()
        Me.Cursor = Cursors.WaitCursor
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

            If ConexionCalrirel.State = ConnectionState.Open Then
                Dim da As New SqlCommand("select [IDTrabajador] ,[Trabajador],[Nivel],[Activo],[Telefono],[Email],[Usuario],[Pass]
                    FROM Trabajadores where Usuario = @usuario", ConexionCalrirel)
                da.Parameters.AddWithValue("@usuario", Trim(TextBoxanom.Text))

                Dim adapter4 = New SqlDataAdapter(da)
                Dim dt4 = New DataTable()
                adapter4.Fill(dt4)
                accpass = Convert.ToString(dt4.Rows(0)("PASS"))
                accniveltra = Convert.ToString(dt4.Rows(0)("Nivel"))
                accnomtra = Convert.ToString(dt4.Rows(0)("Trabajador"))
                accidtra = Convert.ToString(dt4.Rows(0)("IDTrabajador"))
                accactvo = Convert.ToString(dt4.Rows(0)("Activo"))
                acctelefono = Convert.ToString(dt4.Rows(0)("Telefono"))
                accusuario = Convert.ToString(dt4.Rows(0)("Usuario"))
                accemail = Convert.ToString(dt4.Rows(0)("Email"))

                If TextBoxpass.Text <> Trim(accpass) Then
                    MsgBox("CONTRASEÑA INCORRECTA", MsgBoxStyle.Critical)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
                Dim da1 As New SqlCommand("INSERT INTO ControlAcceso (CAIDTrabajador,CAFecha,CAVersion) 
                        VALUES (@idtra,@fecha,@version)", ConexionCalrirel)
                da1.Parameters.AddWithValue("@idtra", accidtra)
                da1.Parameters.AddWithValue("@fecha", Date.Now)
                da1.Parameters.AddWithValue("@version", VERSIONbt)

                Dim Adapter1 = New SqlDataAdapter(da1)
                Dim DtAcceso = New DataTable()
                Adapter1.Fill(DtAcceso)
                Me.Hide()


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
        Dim daa As New SqlCommand("select imagen,IDProducto,Nombre,Precio,IDCategoria,EnUso,ConCombinado from productos 
                order by nombre", ConexionCalrirel)
        Dim adapter = New SqlDataAdapter(daa)
        Dim dt1 = New DataTable()
        daa.CommandTimeout = 100
        Try
            adapter.Fill(dt1)
        Catch ex As Exception
            MsgBox("No se ha podido obtener los productos disponibles" & vbLf & ex.Message, MsgBoxStyle.Critical)
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try
        cuantasImagenes = dt1.Rows.Count
        For ima As Integer = 0 To dt1.Rows.Count - 1
            miArrayimagenes(ima, 0) = dt1.Rows(ima)("IDProducto")
            miArrayimagenes(ima, 1) = dt1.Rows(ima)("Imagen")
            miArrayimagenes(ima, 2) = dt1.Rows(ima)("Nombre")
            miArrayimagenes(ima, 3) = dt1.Rows(ima)("Precio")
            miArrayimagenes(ima, 4) = dt1.Rows(ima)("IDCategoria")
            miArrayimagenes(ima, 5) = dt1.Rows(ima)("EnUso")
            miArrayimagenes(ima, 6) = dt1.Rows(ima)("ConCombinado")
        Next
        Application.DoEvents()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub TextBoxanom_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBoxanom.KeyPress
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
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            e.Handled = True
            Me.ActiveControl = Buttonentrar
        End If
    End Sub


    Private Sub Buttonsalir_Click(sender As Object, e As EventArgs) Handles Buttonsalir.Click
        Me.Dispose()
        Application.Exit()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click

    End Sub
End Class
