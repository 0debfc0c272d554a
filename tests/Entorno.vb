<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One thread for the forms (My.Forms default instances belong to a thread) and a timer that
''' answers the modal MsgBox and InputBox with the queued answers, recording their texts.
''' </summary>
Friend Module Interfaz
    ''' <summary>
    ''' Texts of the answered modal dialogs, in order; the timer only ticks while the UI thread runs
    ''' a queued action and the test thread waits, so the two threads never use this list at once.
    ''' </summary>
    Public ReadOnly Dialogos As New List(Of String)
    ''' <summary>
    ''' One entry per dialog, in the order the dialogs open: a DialogResult closes the dialog with
    ''' that result, and a String is typed into the dialog's first text box before closing it with
    ''' OK.
    ''' </summary>
    Public ReadOnly Respuestas As New Queue(Of Object)
    Private ReadOnly Cola As New BlockingCollection(Of Action)

    ''' <summary>
    ''' A module's constructor runs on first use of any of its members, so the thread exists before
    ''' the first form is touched; STA is what Windows Forms expects, and a background thread does
    ''' not keep the test process alive.
    ''' </summary>
    Sub New()
        Dim hilo As New Thread(AddressOf Bucle) With {.IsBackground = True}
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
    End Sub

    Private Sub Bucle()
        ' Created on this thread, the timer ticks only while this thread pumps messages, which
        ' happens inside a modal dialog's own loop or in DoEvents, exactly when a dialog may be
        ' waiting.
        Dim reloj As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler reloj.Tick, AddressOf Contestar
        reloj.Start()
        For Each accion In Cola.GetConsumingEnumerable()
            accion()
        Next
    End Sub

    ' With no answer queued, the dialog closes with OK.
    Private Sub Contestar(sender As Object, e As EventArgs)
        ' The list is copied first because setting DialogResult closes the dialog and changes
        ' OpenForms during the loop.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            ' A dialog that already has a result but has not closed yet is not answered twice.
            If Not f.Modal OrElse f.DialogResult <> DialogResult.None Then Continue For
            ' Records the message box's text from a private msgbox_text field when the form has
            ' one, otherwise the form's caption.
            Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)
            Dialogos.Add(If(texto, f.Text))
            Dim respuesta = If(Respuestas.Count > 0, Respuestas.Dequeue(), DialogResult.OK)
            If TypeOf respuesta Is String Then
                CajaDeTexto(f).Text = respuesta
                respuesta = DialogResult.OK
            End If
            f.DialogResult = respuesta
        Next
    End Sub

    Private Function CajaDeTexto(padre As Control) As TextBox
        For Each c As Control In padre.Controls
            If TypeOf c Is TextBox Then Return c
            Dim dentro = CajaDeTexto(c)
            If dentro IsNot Nothing Then Return dentro
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the action on the UI thread and blocks until it ends; DoEvents afterwards lets messages
    ''' posted by the action run before the caller asserts.
    ''' </summary>
    Public Sub EnHiloUI(accion As Action)
        Dim fallo As ExceptionDispatchInfo = Nothing
        Using hecho As New ManualResetEventSlim()
            Cola.Add(Sub()
                         Try
                             accion()
                             Application.DoEvents()
                         Catch ex As Exception
                             ' The exception is rethrown on the calling thread with its original
                             ' stack, so a failed Assert inside the action fails the test; Set in
                             ' Finally makes Wait return either way.
                             fallo = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             hecho.Set()
                         End Try
                     End Sub)
            hecho.Wait()
        End Using
        fallo?.Throw()
    End Sub

    Public Sub Pulsar(boton As Button)
        ' DoEvents processes what the click posted before the next step looks at the forms.
        boton.PerformClick()
        Application.DoEvents()
    End Sub

    Public ReadOnly Property Formularios As Kiosko_Calrirel.My.MyProject.MyForms
        Get
            Return Kiosko_Calrirel.My.MyProject.Forms
        End Get
    End Property
End Module

''' <summary>
''' Each test has its own KIOSKO_DATA folder with both catalogs made afresh from Calrirel.sql and the
''' example data, and starts with no form open.
''' </summary>
Public MustInherit Class Entorno
    Implements IDisposable

    ' Acceso_Load rewrites the string to the server it chose: each test starts from the first one.
    Private Shared ReadOnly CadenaInicial As String = Kiosko_Calrirel.CadenaConexionCalrirel
    Protected Const Traza As String = "insert into trazas (TZTicket, TZIDProducto, TZCantidad, TZPrecio, TZTotal, TZIDTrabajador, TZFecha, TZEstado) values "
    ''' <summary>
    ''' The GUID is new for each instance, and xUnit builds one instance per test, so every test
    ''' gets its own folder.
    ''' </summary>
    Protected ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "kiosko-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Carpeta)
        Dim base = AppDomain.CurrentDomain.BaseDirectory
        Dim script = File.ReadAllText(Path.Combine(base, "Calrirel.sql")) & File.ReadAllText(Path.Combine(base, "ejemplo.sql"))
        For Each catalogo In {"Calrireleventos", "Calrirel2"}
            Consultar(catalogo, script)
        Next
        ' The variable is process-wide, so parallel tests would clash; the assembly attribute
        ' turns parallel runs off.
        Environment.SetEnvironmentVariable("KIOSKO_DATA", Carpeta)
        Kiosko_Calrirel.CadenaConexionCalrirel = CadenaInicial
        Dialogos.Clear()
        Respuestas.Clear()
    End Sub

    Protected Function Consultar(catalogo As String, sql As String) As DataTable
        ' Opens a new connection for each call and holds none between calls; Fill also runs
        ' statements that return no rows and gives an empty table, so inserts and whole scripts go
        ' through here too.
        Using conexion As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Carpeta, catalogo & ".db"))
            Dim tabla As New DataTable
            Using adaptador As New Mono.Data.Sqlite.SqliteDataAdapter(sql, conexion)
                adaptador.Fill(tabla)
            End Using
            Return tabla
        End Using
    End Function

    ' Texts of the PDFs that the printer stand-in (cups-pdf queue) leaves in $HOME/PDF since 'desde'.
    Protected Function Impresos(desde As Date, cuantos As Integer) As List(Of String)
        Dim carpeta = New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF"))
        ' Polls every 250 ms for up to 240 tries, about a minute; files older than desde are
        ' ignored, and a missing folder counts as none.
        For intento = 1 To 240
            Dim nuevos = If(carpeta.Exists, carpeta.GetFiles("*.pdf").Where(Function(f) f.LastWriteTime >= desde).ToList(), New List(Of FileInfo))
            If nuevos.Count >= cuantos Then
                ' Half a second more lets files just created finish being written; any number of
                ' files above cuantos is returned.
                Thread.Sleep(500)
                Return nuevos.Select(Function(f) PdfATexto(f.FullName)).ToList()
            End If
            Thread.Sleep(250)
        Next
        Throw New TimeoutException("La impresora sustituta no ha dejado " & cuantos & " PDF en " & carpeta.FullName)
    End Function

    Private Function PdfATexto(archivo As String) As String
        ' -layout keeps the column spacing, and "-" sends the text to standard output, which is
        ' read fully before WaitForExit.
        Using pdftotext = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & archivo & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8})
            Dim texto = pdftotext.StandardOutput.ReadToEnd()
            pdftotext.WaitForExit()
            Return texto
        End Using
    End Function

    ' Starts as the program does: Acceso_Load asks about the local database.
    Protected Sub Arrancar(local As DialogResult)
        ' Queued before Show because the question is asked while the form loads, inside Show
        ' itself.
        Respuestas.Enqueue(local)
        Formularios.Acceso.Show()
    End Sub

    Protected Sub Entrar(usuario As String, pass As String, Optional local As DialogResult = DialogResult.Yes)
        Arrancar(local)
        Formularios.Acceso.TextBoxanom.Text = usuario
        Formularios.Acceso.TextBoxpass.Text = pass
        Pulsar(Formularios.Acceso.Buttonentrar)
    End Sub

    Protected Function AbrirVenta() As Kiosko_Calrirel.Venta
        Entrar("camarero", "1234")
        Pulsar(Formularios.MenuB.Buttonventa)
        Return Formularios.Venta
    End Function

    ' Opens a product panel and clicks the products whose IDProducto is given.
    Protected Sub Añadir(venta As Kiosko_Calrirel.Venta, panel As Button, ParamArray productos() As String)
        Pulsar(panel)
        For Each producto In productos
            ' Product buttons are named by their id, so Controls(name) finds them by key.
            Pulsar(venta.FlowLayoutPanelBEBIDAS.Controls(producto))
        Next
    End Sub

    Protected Function Columna(venta As Kiosko_Calrirel.Venta, nombre As String) As Object()
        Return venta.DataGridViewventa.Rows.Cast(Of DataGridViewRow)().Select(Function(f) f.Cells(nombre).Value).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        EnHiloUI(Sub()
                     ' The list is copied first, since disposing a form removes it from OpenForms;
                     ' disposed default instances are then recreated by My.Forms in the next test.
                     For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                         f.Dispose()
                     Next
                 End Sub)
        Directory.Delete(Carpeta, True)
    End Sub
End Class
