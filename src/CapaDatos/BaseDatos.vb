Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Microsoft.Win32

Namespace CapaDatos
''' <summary>
''' Clase que maneja las principales funciones de manejos de la base de datos.
''' </summary>
Public Class BaseDatos
    Inherits Base

    Public Enum TipoBaseDatos As Integer
        ' Tipos de base de datos soportados
        MSAccess = 0
        MSSqlServer = 1
    End Enum

    ''' <summary>
    ''' A shared list of every instance. The parameterless constructor adds each new object, and all
    ''' other constructors chain to it.
    ''' </summary>
    Public Shared Property BasesDatos As New ObservableCollection(Of BaseDatos)

    Public Property Servidor As Servidor
    Public Property Tablas As New ObservableCollection(Of Tabla)
    Public Property Registro As RegistryKey


    Public Property Tipo As TipoBaseDatos
        Get
            Return _Tipo
        End Get
        Set(value As TipoBaseDatos)
            _Tipo = value
            _NCP("Tipo")
            ' Setters write to the registry as soon as a key is attached. Without a key only the
            ' in-memory value and the notification change.
            If Registro IsNot Nothing Then
                ' The registry stores 0 for Access and 1 for any other type, which matches the
                ' enum values.
                Registro.SetValue("Tipo", If(Tipo = TipoBaseDatos.MSAccess, 0, 1))
            End If
        End Set
    End Property

    Public Property Usar As Boolean
        Get
            Return _Usar
        End Get
        Set(value As Boolean)
            _Usar = value
            _NCP("Usar")
            If Registro IsNot Nothing Then
                Registro.SetValue("usar", Usar)
            End If
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
            _NCP("Nombre")
            If Registro IsNot Nothing Then
                Registro.SetValue("nombre", Nombre)
            End If
        End Set
    End Property

    Public Property Titulo As String
        Get
            Return _Titulo
        End Get
        Set(value As String)
            _Titulo = value
            _NCP("Titulo")
            If Registro IsNot Nothing Then
                Registro.SetValue("titulo", Titulo)
            End If
        End Set
    End Property

    Public Property Valido As Boolean
        Get
            Return _Valido
        End Get
        Set(value As Boolean)
            _Valido = value
            _NCP("Valido")
            If Registro IsNot Nothing Then
                Registro.SetValue("valido", Valido)
            End If
        End Set
    End Property

    Public ReadOnly Property Conexion As Data.Common.DbConnection
        Get
            ' The connection is built once and cached. Later changes to Tipo, Nombre or Servidor
            ' do not rebuild it.
            If _Conexion IsNot Nothing Then Return _Conexion
            ' Returns Nothing while no server is set, so Conectar and Desconectar then do nothing.
            If CadenaConexion Is Nothing Then Return Nothing

            If Tipo = TipoBaseDatos.MSSqlServer Then
                _Conexion = New Data.SqlClient.SqlConnection(CadenaConexion)
            Else
                _Conexion = New Data.OleDb.OleDbConnection(CadenaConexion)
            End If
            Return _Conexion
        End Get
    End Property

    ''' <summary>
    ''' Obtiene la cadena de conexión según su tipo de conexión.
    ''' </summary>
    ''' <returns>cadena de conexión a la base de datos.</returns>
    Public ReadOnly Property CadenaConexion As String
        Get
            If Servidor Is Nothing Then Return Nothing
            Dim csb As Data.Common.DbConnectionStringBuilder

            ' For Access, Nombre is the file path used as DataSource. A Servidor must still be set
            ' to reach this point.
            If Tipo = TipoBaseDatos.MSAccess Then
                csb = New OleDb.OleDbConnectionStringBuilder With {
                    .DataSource = Nombre,
                    .Provider = "Microsoft.Jet.OLEDB.4.0"
                }
            Else
                ' A trusted connection uses Windows authentication. Otherwise the server's SQL
                ' login and password are sent.
                If Servidor.Confianza Then
                    ' Si el servidor de Sql Server permite conexiones de confianza (seguras)
                    csb = New SqlClient.SqlConnectionStringBuilder With {
                        .DataSource = Servidor.Nombre,
                        .IntegratedSecurity = True,
                        .InitialCatalog = Nombre
                    }
                Else
                    ' Si no existe confianza con el servidor normalmente por que son de dominios diferente.
                    csb = New SqlClient.SqlConnectionStringBuilder With {
                        .DataSource = Servidor.Nombre,
                        .UserID = Servidor.Usuario,
                        .Password = Servidor.Contrasena,
                        .InitialCatalog = Nombre
                    }
                End If
            End If

            Return csb.ConnectionString
        End Get
    End Property

    Public Sub New()
        ' Guards against adding the same instance twice to the shared list.
        If Not BasesDatos.Contains(Me) Then BasesDatos.Add(Me)
    End Sub

    ''' <summary>
    ''' Crea una instancia de la base de datos a partir de un regitro.
    ''' </summary>
    ''' <param name="claveRegistro">subclave de registro.</param>
    ''' <param name="servidor">servidor asociado.</param>
    Public Sub New(claveRegistro As RegistryKey, servidor As Servidor)
        Me.New()
        Me.Servidor = servidor
        Me.Registro = claveRegistro
        ' Backing fields are set directly so that loading does not write the same values back or
        ' raise notifications. A missing value converts to 0 (MSAccess) or False. Valido is not
        ' read here; Validar loads it.
        _Tipo = Registro.GetValue("tipo")
        _Usar = Registro.GetValue("usar")
        _Nombre = Registro.GetValue("nombre")
        _Titulo = Registro.GetValue("titulo")
    End Sub

    ''' <summary>
    ''' Crea una instancia individual de la base de datos.
    ''' </summary>
    ''' <param name="tipo">tipo de base de datos.</param>
    ''' <param name="nombre">ruta o nombre de la base de datos.</param>
    ''' <param name="titulo">titulo de la base de datos.</param>
    Public Sub New(servidor As Servidor, tipo As TipoBaseDatos, nombre As String, titulo As String)
        Me.New()
        Me.Servidor = servidor
        Me.Tipo = tipo
        Me.Nombre = nombre
        Me.Titulo = titulo
        ' Servidor must not be null here, because its list is accessed without a check.
        If Not Me.Servidor.BasesDatos.Contains(Me) Then
            Me.Servidor.BasesDatos.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' Inicia la conexión a la base de datos.
    ''' </summary>
    Public Sub Conectar()
        If Conexion Is Nothing Then Return
        ' Conectar reuses the single cached connection and opens it only if it is not already
        ' open.
        If Conexion.State <> ConnectionState.Open Then
            Conexion.Open()
        End If
    End Sub

    ''' <summary>
    ''' Finaliza la conexión a la base de datos.
    ''' </summary>
    Public Sub Desconectar()
        If Conexion Is Nothing Then Return
        If Conexion.State <> ConnectionState.Closed Then
            Conexion.Close()
        End If
    End Sub

    ''' <summary>
    ''' Verifica si la base de datos es válida.
    ''' </summary>
    Public Sub Validar()
        If _Registro IsNot Nothing Then
            Dim llaves = _Registro.GetValueNames()
            ' A stored "valido" value takes precedence. Only when none exists is the engParameter
            ' table probed, and that adds the table to Tablas.
            If llaves.Contains("valido") Then
                _Valido = Registro.GetValue("valido")
                Return
            End If
        End If

        _Valido = Tabla("engParameter").Existe()
    End Sub

    Public Function Comando(instruccion As String, Optional parametros As Object = Nothing, Optional tipoComando As CommandType = CommandType.Text) As Data.Common.DbCommand
        Dim comm As Data.Common.DbCommand

        ' Se establece el comando para el tipo de base de datos actual.
        If Tipo = TipoBaseDatos.MSSqlServer Then
            comm = New SqlClient.SqlCommand(instruccion, Conexion)
        Else
            comm = New OleDb.OleDbCommand(instruccion, Conexion)
        End If

        ' Si hay parametros se asignan al comando.
        If parametros IsNot Nothing Then
            ' Each parameter must be indexable as name at 0 and value at 1. OleDb binds parameters
            ' by position, not by name, so for Access their order must match the placeholders.
            For Each parametro In parametros
                Dim llave = parametro(0),
                    valor = parametro(1)

                If Tipo = TipoBaseDatos.MSAccess Then
                    Dim ad = DirectCast(comm, OleDb.OleDbCommand)
                    ad.Parameters.AddWithValue(llave, valor)
                Else
                    Dim ad = DirectCast(comm, SqlClient.SqlCommand)
                    ad.Parameters.AddWithValue(llave, valor)
                End If
            Next
        End If

        ' Se establece el tipo de instruccíon a enviar.
        comm.CommandType = tipoComando
        Return comm
    End Function

    Public Function Tabla(nombre As String) As Tabla
        ' The lookup is case-insensitive. An unknown name creates and caches a new Tabla, so this
        ' never returns Nothing.
        Dim encontrada = Tablas.Where(Function(t) UCase(t.Nombre) = UCase(nombre)).FirstOrDefault
        If encontrada Is Nothing Then
            encontrada = New Tabla(nombre, Me)
            Tablas.Add(encontrada)
        End If
        Return encontrada
    End Function

    ''' <summary>
    ''' The connection is opened for this call and closed after it, even when the statement fails.
    ''' </summary>
    Public Function EjecutarComando(sql As String, Optional parametros As Object = Nothing, Optional tipoComando As Integer = CommandType.Text) As Integer
        Conectar()
        Dim r As Integer = 0

        Try
            Using comm = Comando(sql, parametros, tipoComando)
                comm.CommandTimeout = 3600      ' Una hora máximo de espera.
                r = comm.ExecuteNonQuery()
            End Using
        Finally
            Desconectar()
        End Try
        Return r
    End Function

    Public Function EjecutarEscalar(sql As String, Optional parametros As Object = Nothing, Optional tipoComando As Integer = CommandType.Text) As Object
        Conectar()
        Dim r As Object = Nothing

        Try
            Using comm = Comando(sql, parametros, tipoComando)
                comm.CommandTimeout = 3600      ' Una hora máximo de espera.
                r = comm.ExecuteScalar()
            End Using
        Finally
            Desconectar()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' The connection is left open because the returned reader still reads from it.
    ''' </summary>
    Public Function EjecutarLector(sql As String, Optional parametros As Object = Nothing, Optional tipoComando As Integer = CommandType.Text) As Data.Common.DbDataReader
        Conectar()
        ' Se crea el comando para el tipo de consultas.
        Dim comm = Comando(sql, parametros, tipoComando)

        ' Se ejecuta el lector.
        Return comm.ExecuteReader()
    End Function

    Public Function CrearTablaMemoria(sql As String, Optional parametros As Object = Nothing, Optional tipoComando As Integer = CommandType.Text) As DataTable
        Conectar()
        ' Se crea el comando para el tipo de consultas.
        Dim dtb As New DataTable()
        Using comm = Comando(sql, parametros, tipoComando)
            Using adp As Data.Common.DbDataAdapter = If(Tipo = TipoBaseDatos.MSSqlServer, New SqlDataAdapter(comm), New OleDb.OleDbDataAdapter(comm))
                adp.Fill(dtb)
            End Using
        End Using
        Desconectar()
        Return dtb
    End Function

    Public Function Instalacion() As BaseDatosInstalacion
        Return New BaseDatosInstalacion(Me)
    End Function

    ''' <summary>
    ''' Registra la base de datos en el servidor.
    ''' </summary>
    Public Sub Registrar()
        If Servidor Is Nothing Then Return
        ' The subkey is named from Titulo with each backslash replaced by an underscore, since a
        ' backslash would create nested keys. For example, "Ventas\Norte" becomes "Ventas_Norte".
        ' Titulo must be set when no key exists yet.
        If _Registro Is Nothing Then _Registro = Servidor.Registro.CreateSubKey(Titulo.Replace("\", "_"))
        Dim valorTipo = If(Me.Tipo = TipoBaseDatos.MSAccess, 0, 1)

        ' All values are written on every call, including Usar and Valido when they are False.
        _Registro.SetValue("tipo", valorTipo)
        _Registro.SetValue("usar", Usar)
        _Registro.SetValue("valido", Valido)

        If Nombre IsNot Nothing Then _Registro.SetValue("nombre", Nombre)
        If Titulo IsNot Nothing Then _Registro.SetValue("titulo", Titulo)
    End Sub


    Private _Usar As Boolean

    Private _Nombre As String

    Private _Titulo As String

    Private _Tipo As TipoBaseDatos

    Private _Valido As Boolean

    Private _Conexion As Data.Common.DbConnection
End Class
End Namespace
