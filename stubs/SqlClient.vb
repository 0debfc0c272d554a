' STAND-IN for SQL Server on this machine: not the SQL Server client.
' Compiled with the program (KioskoCalrirel.vbproj), it takes the place of System.Data.SqlClient with
' only the members the program calls. SQLite does the work (Mono.Data.Sqlite): each catalog
' ("initial catalog=" of the connection string) is a file <catalog>.db in the folder named by the
' environment variable KIOSKO_DATA, or the current folder when it is unset. The address in the
' connection string is never contacted. A missing file fails to open, as an unreachable server does.
Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Private ReadOnly CadenaConexion As String
        Friend Sqlite As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(connectionString As String)
            CadenaConexion = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Dim catalogo As String = Nothing
            For Each parte In CadenaConexion.Split(";"c)
                Dim clave = parte.Split("="c)
                If clave.Length = 2 AndAlso String.Equals(clave(0).Trim(), "initial catalog", StringComparison.OrdinalIgnoreCase) Then catalogo = clave(1).Trim()
            Next
            Dim carpeta = Environment.GetEnvironmentVariable("KIOSKO_DATA")
            If String.IsNullOrEmpty(carpeta) Then carpeta = Environment.CurrentDirectory
            Dim archivo = IO.Path.Combine(carpeta, catalogo & ".db")
            If catalogo Is Nothing OrElse Not IO.File.Exists(archivo) Then
                Throw New IO.FileNotFoundException("No se puede conectar con la base de datos " & catalogo, archivo)
            End If
            Sqlite = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & archivo)
            Sqlite.Open()
        End Sub
    End Class

    Public Class SqlCommand
        Friend ReadOnly Conexion As SqlConnection
        Friend ReadOnly Sqlite As New Mono.Data.Sqlite.SqliteCommand()

        Public Sub New(cmdText As String, connection As SqlConnection)
            Sqlite.CommandText = cmdText
            Conexion = connection
        End Sub

        Public ReadOnly Property Parameters As Mono.Data.Sqlite.SqliteParameterCollection
            Get
                Return Sqlite.Parameters
            End Get
        End Property

        Public Property CommandTimeout As Integer
            Get
                Return Sqlite.CommandTimeout
            End Get
            Set(value As Integer)
                Sqlite.CommandTimeout = value
            End Set
        End Property
    End Class

    Public Class SqlDataAdapter
        Private ReadOnly Comando As SqlCommand

        Public Sub New(selectCommand As SqlCommand)
            Comando = selectCommand
        End Sub

        ' As SqlDataAdapter does: opens a closed connection and closes it again afterwards.
        Public Function Fill(dataTable As DataTable) As Integer
            Dim conexion = Comando.Conexion
            Dim estabaAbierta = conexion.State = ConnectionState.Open
            If Not estabaAbierta Then conexion.Open()
            Try
                Comando.Sqlite.Connection = conexion.Sqlite
                Using adaptador As New Mono.Data.Sqlite.SqliteDataAdapter(Comando.Sqlite)
                    Return adaptador.Fill(dataTable)
                End Using
            Finally
                If Not estabaAbierta Then conexion.Sqlite.Close()
            End Try
        End Function
    End Class
End Namespace
