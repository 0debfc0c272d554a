''' <summary>
''' Values the forms share: connection strings, version, the worker who logged in and the product
''' list that login loads.
''' </summary>
Module Globales

    ' Acceso_Load opens this string on Yes (local database) and the LC one on No.
    Public CadenaConexionCalrirel As String = "Data Source=sqlhost.example\CALRIRELLOCAL;initial catalog=Calrireleventos;Integrated Security=true;Connection Timeout=2"
    ' The LC string holds the server's user and password, so it is read from App.config.
    Public CadenaConexionCalrirelLC As String = System.Configuration.ConfigurationManager.ConnectionStrings("CalrirelLC").ConnectionString

    Public VERSIONbt As String = "1.0"

    ' The worker who logged in (table Trabajadores)
    Public accpass, accniveltra, accnomtra, accidtra, accactvo, acctelefono, accusuario, accemail As String

    ' Products: IDProducto, Imagen, Nombre, Precio, IDCategoria, EnUso and ConCombinado a row.
    ' The product panels run up to cuantasImagenes itself, so there is always a row to spare.
    Public cuantasImagenes As Integer
    Public miArrayimagenes(1000, 6) As Object

    ' 1 prints the event logo and prefixes
    Public bEvento As Integer
End Module
