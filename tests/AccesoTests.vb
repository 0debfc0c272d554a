''' <summary>
''' Exercises the login form and the menu it leads to by driving the real forms on the shared UI
''' thread. Each test starts the program through Arrancar or Entrar, which queue the answer to the
''' startup database question, then presses buttons and checks which forms are visible inside
''' EnHiloUI. Dialog texts and ControlAcceso rows are checked afterwards on the test thread, from
''' Dialogos and Consultar.
''' </summary>
Public Class AccesoTests
    Inherits Entorno

    <Fact>
    Public Sub Entrar_registra_el_acceso_carga_los_productos_y_muestra_el_menu()
        EnHiloUI(Sub()
                     Entrar("camarero", "1234")
                     Assert.Equal("1.0", Formularios.Acceso.Labelvr.Text)
                     Assert.False(Formularios.Acceso.Visible)
                     Assert.True(Formularios.MenuB.Visible)
                 End Sub)
        ' These checks run after EnHiloUI has returned, so the product array filled during login
        ' is complete: six entries, the first holding a product name in its third column.
        Assert.Equal(6, Kiosko_Calrirel.cuantasImagenes)
        Assert.Equal("Bocadillo", Kiosko_Calrirel.miArrayimagenes(0, 2))
        Dim acceso = Consultar("Calrireleventos", "select CAIDTrabajador, CAVersion from ControlAcceso").Rows
        Assert.Equal(1, acceso.Count)
        Assert.Equal(1L, acceso(0)("CAIDTrabajador"))
        Assert.Equal("1.0", acceso(0)("CAVersion"))
    End Sub

    <Fact>
    Public Sub Contestar_No_usa_la_otra_base_de_datos()
        EnHiloUI(Sub()
                     ' Answering No switches the program to the Calrirel2 catalog, so the access
                     ' row lands there and the default catalog stays empty.
                     Entrar("camarero", "1234", DialogResult.No)
                 End Sub)
        Assert.Equal(1, Consultar("Calrirel2", "select * from ControlAcceso").Rows.Count)
        Assert.Equal(0, Consultar("Calrireleventos", "select * from ControlAcceso").Rows.Count)
    End Sub

    <Theory>
    <InlineData("camarero", "", "ESCRIBE EL NOMBRE DE USUARIO")>
    <InlineData("nadie", "1234", "No se puede encontrar el usuario: nadie")>
    <InlineData("camarero", "4321", "CONTRASEÑA INCORRECTA")>
    Public Sub Un_acceso_fallido_avisa_y_no_se_registra(usuario As String, pass As String, aviso As String)
        EnHiloUI(Sub()
                     Entrar(usuario, pass)
                     Assert.True(Formularios.Acceso.Visible)
                     Assert.False(Formularios.MenuB.Visible)
                 End Sub)
        ' Each failure shows one of these messages, recorded by the Interfaz timer, and the form
        ' stays up without writing a ControlAcceso row.
        Assert.Contains(aviso, Dialogos)
        Assert.Equal(0, Consultar("Calrireleventos", "select * from ControlAcceso").Rows.Count)
    End Sub

    <Fact>
    Public Sub Sin_base_de_datos_avisa_y_cierra_el_acceso()
        File.Delete(Path.Combine(Carpeta, "Calrireleventos.db"))
        EnHiloUI(Sub()
                     ' The instance is captured before Arrancar because My.Forms recreates a
                     ' disposed default instance on the next access, so reading Formularios.Acceso
                     ' afterwards would return a new form.
                     Dim acceso = Formularios.Acceso
                     Arrancar(DialogResult.Yes)
                     Assert.True(acceso.IsDisposed)
                 End Sub)
        Assert.Contains("No se ha podido conectar al servidor por internet ni por lan", Dialogos)
    End Sub

    <Fact>
    Public Sub Intro_pasa_del_usuario_a_la_contraseña_y_a_Entrar()
        EnHiloUI(Sub()
                     Arrancar(DialogResult.Yes)
                     Dim acceso = Formularios.Acceso
                     acceso.TextBoxanom.Text = "camarero"
                     ' Enter arrives only as a KeyPress, with no real keyboard input; each press
                     ' is expected to move the focus one control forward.
                     Teclear(acceso.TextBoxanom, ChrW(Keys.Return))
                     Assert.Same(acceso.TextBoxpass, acceso.ActiveControl)
                     acceso.TextBoxpass.Text = "1234"
                     Teclear(acceso.TextBoxpass, ChrW(Keys.Return))
                     Assert.Same(acceso.Buttonentrar, acceso.ActiveControl)
                 End Sub)
    End Sub

    <Fact>
    Public Sub El_menu_abre_Venta_y_Cierre_y_Cierre_vuelve_al_menu()
        EnHiloUI(Sub()
                     Entrar("camarero", "1234")
                     Pulsar(Formularios.MenuB.Buttonventa)
                     Assert.True(Formularios.Venta.Visible)
                     Assert.False(Formularios.MenuB.Visible)
                     Formularios.Venta.Hide()
                     Formularios.MenuB.Show()
                     Pulsar(Formularios.MenuB.Buttoncierre)
                     Dim cierre = Formularios.Cierre
                     Assert.True(cierre.Visible)
                     Assert.False(Formularios.MenuB.Visible)
                     ' Leaving Cierre disposes it, unlike Venta, which is only hidden, and brings
                     ' the menu back.
                     Pulsar(cierre.Buttoncrsalir)
                     Assert.True(Formularios.MenuB.Visible)
                     Assert.True(cierre.IsDisposed)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Salir_en_el_acceso_y_en_el_menu_cierra_el_programa()
        EnHiloUI(Sub()
                     Arrancar(DialogResult.Yes)
                     Pulsar(Formularios.Acceso.Buttonsalir)
                     ' Closing every form does not end the test: Entrar then gets fresh default
                     ' instances from My.Forms, so the same run can also check the menu's exit.
                     Assert.Empty(Application.OpenForms)
                     Entrar("camarero", "1234")
                     Pulsar(Formularios.MenuB.Buttonsalir)
                     Assert.Empty(Application.OpenForms)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Invokes the protected Control.OnKeyPress through reflection, which runs the box's KeyPress
    ''' handlers as if the key had been typed.
    ''' </summary>
    Private Sub Teclear(caja As TextBox, tecla As Char)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(caja, {New KeyPressEventArgs(tecla)})
    End Sub
End Class
