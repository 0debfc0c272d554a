''' <summary>
''' Valores que comparten los formularios: cadenas de conexión, versión, datos del trabajador que
''' ha entrado y la lista de productos que se carga al entrar.
''' </summary>
Module Globales

    ' Acceso_Load abre esta cadena al contestar Sí (BBDD local) y la otra al contestar No.
    Public CadenaConexionCalrirel As String = "Data Source=sqlhost.example\CALRIRELLOCAL;initial catalog=Calrireleventos;Integrated Security=true;Connection Timeout=2"
    Public CadenaConexionCalrirelLC As String = "Data Source=203.0.113.10,50152;User ID=sa; password=<password>;initial catalog=Calrirel2;Integrated Security=false;Connection Timeout=2"

    Public VERSIONbt As String = "1.0"

    ' Trabajador que ha entrado (tabla Trabajadores)
    Public accpass, accniveltra, accnomtra, accidtra, accactvo, acctelefono, accusuario, accemail As String

    ' Productos: IDProducto, Imagen, Nombre, Precio, IDCategoria, EnUso y ConCombinado por fila.
    ' Buttoncafes_Click recorre hasta cuantasImagenes incluido, así que sobra siempre una fila.
    Public cuantasImagenes As Integer
    Public miArrayimagenes(1000, 6) As Object

    ' 1 imprime el logo y los prefijos de evento
    Public bEvento As Integer
End Module
