' Keeps a list of database servers in the registry and builds each server's database list from it.
' The shared ServidoresBD list is loaded once from the subkeys of
' Application.RegistroServidoresBD, each read by the registry constructor. Once loaded, it always
' holds an MSAccess entry, which is created and registered on demand. Property setters write
' straight through to a server's key once it has one; servers built by name have no key until
' Registrar creates it. SQL Server entries also ask the server itself for its databases, then
' merge in the per-database subkeys. Tabla checks for a table through its database's connection,
' and Sentencia holds a column, a value and an operator.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Microsoft.Win32

Namespace CapaDatos
Public Class Servidor
    Inherits Base

#Region "Propiedades"
    ''' <summary>
    ''' Stored in the registry as the integer 0 or 1 under the value "tipo".
    ''' </summary>
    Public Enum TipoServidor
        MSAccess = 0
        MSSqlServer = 1
    End Enum

    Private _RegistroBasesDatos As RegistryKey

    ''' <summary>
    ''' Lazily filled cache: it is Nothing until the first read of ServidoresBD, and from then on
    ''' that same collection is returned.
    ''' </summary>
    Private Shared _ServidoresBD As ObservableCollection(Of Servidor)
    Public Shared ReadOnly Property ServidoresBD As ObservableCollection(Of Servidor)
        Get
            Return obtenerServidores()
        End Get
    End Property

    Public Shared ReadOnly Property ServidorAccess As Servidor
        Get
            ' Reading ServidoresBD here loads the cache first if needed. When no Access entry was
            ' loaded, one named "MSAccess" is created, written to the registry and added, so later
            ' reads find it.
            Dim srva As Servidor = (From svr As Servidor In ServidoresBD Where svr.Tipo = TipoServidor.MSAccess).FirstOrDefault
            If srva Is Nothing Then
                srva = New Servidor("MSAccess")
                srva.Registrar()
                ServidoresBD.Add(srva)
            End If
            Return srva
        End Get
    End Property

    Private _Tipo As TipoServidor
    Public Property Tipo As TipoServidor
        Get
            Return _Tipo
        End Get
        Set(value As TipoServidor)
            _Tipo = value
            _NCP("Tipo")
            ' Setters save only when a registry key is attached. In the name-based constructors
            ' Registro is Nothing, so values stay in memory until Registrar.
            If Registro IsNot Nothing Then Registro.SetValue("tipo", If(Tipo = TipoServidor.MSAccess, 0, 1))
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
            _NCP("Nombre")
            If Registro IsNot Nothing Then Registro.SetValue("nombre", _Nombre)
        End Set
    End Property

    Private _Confianza As Boolean
    Public Property Confianza As Boolean
        Get
            Return _Confianza
        End Get
        Set(value As Boolean)
            _Confianza = value
            _NCP("Confianza")
            If Registro IsNot Nothing Then Registro.SetValue("confianza", _Confianza)
        End Set
    End Property

    Private _Usuario As String
    Public Property Usuario As String
        Get
            Return _Usuario
        End Get
        Set(value As String)
            _Usuario = value
            _NCP("Usuario")
            If Registro IsNot Nothing Then Registro.SetValue("usuario", _Usuario)
        End Set
    End Property

    Private _Contrasena As String
    Public Property Contrasena As String
        Get
            Return _Contrasena
        End Get
        Set(value As String)
            _Contrasena = value
            _NCP("Contrasena")
            If Registro IsNot Nothing Then
                ' The password is stored only in encrypted form; the registry constructor decrypts
                ' it when reading it back.
                Registro.SetValue("contraseña", Application.CifrarCadena(_Contrasena))
            End If
        End Set
    End Property

    Public Property BasesDatos As New ObservableCollection(Of BaseDatos)
    Public Property Registro As RegistryKey
    Public Property BasesReg As New List(Of Object)

#End Region

    Public Sub New()
    End Sub
    Public Sub New(ByVal claveRegistro As RegistryKey)
        Me.Registro = claveRegistro
        ' Backing fields are filled directly rather than through the setters, so loading does not
        ' write the same values back to the key.
        _Tipo = Registro.GetValue("tipo")
        _Nombre = Registro.GetValue("nombre")
        _Confianza = Registro.GetValue("confianza")
        _Usuario = Registro.GetValue("usuario")
        Dim contraseña As Object = Registro.GetValue("contraseña")
        ' A missing or empty stored password leaves _Contrasena as Nothing instead of being
        ' decrypted.
        _Contrasena = If(String.IsNullOrEmpty(contraseña), Nothing, Application.DescifrarCadena(contraseña))

        ' For SQL Server the live database list is fetched first, so the registry subkeys below
        ' can be merged into it.
        If Tipo = TipoServidor.MSSqlServer Then
            ActualizarBDs()
        End If

        For Each subClave As String In Me.Registro.GetSubKeyNames
            Dim clave As RegistryKey = Registro.OpenSubKey(subClave, True)
            Dim claveNombre As Object = clave.GetValue("nombre")
            ' Names match case-insensitively, so a subkey named "ventas" updates a database listed
            ' as "VENTAS". SingleOrDefault throws if two listed databases differ only by case.
            Dim bd As BaseDatos = BasesDatos.SingleOrDefault(Function(base) UCase(base.Nombre) = UCase(claveNombre))
            If bd IsNot Nothing Then
                ' A matched database only takes the "usar" flag from the subkey, and the key is
                ' closed here. An unmatched subkey becomes a new BaseDatos that receives the
                ' still-open key.
                bd.Usar = clave.GetValue("usar")
                clave.Close()
            Else
                bd = New BaseDatos(clave, Me)
                Me.BasesDatos.Add(bd)
            End If
            bd.Validar()
        Next
    End Sub
    Public Sub New(ByVal nombre As String)
        ' Chains to the empty constructor, so Registro is Nothing and the property setters below
        ' write nothing to the registry.
        Me.New
        Me.Nombre = nombre
        Me.Tipo = TipoServidor.MSAccess
    End Sub
    Public Sub New(ByVal nombre As String, ByVal confianza As Boolean)
        Me.New
        Me.Nombre = nombre
        Me.Tipo = TipoServidor.MSSqlServer
        Me.Confianza = confianza
    End Sub
    Public Sub New(ByVal nombre As String, ByVal usuario As String, ByVal contraseña As String)
        Me.New
        Me.Nombre = nombre
        Me.Tipo = TipoServidor.MSSqlServer
        Me.Usuario = usuario
        Me.Contrasena = contraseña
        Me.Confianza = False
    End Sub

    Public Sub ActualizarBDs()
        ' Any failure to connect or read, such as an unreachable server or rejected credentials,
        ' is caught and ignored, so building a server still completes.
        Try
            ' Trusted connections use Windows authentication; otherwise the stored user and
            ' password go into the connection string.
            Dim strB As New SqlConnectionStringBuilder
            With strB
                .DataSource = Nombre
                If Confianza Then
                    .IntegratedSecurity = True
                Else
                    .UserID = Usuario
                    .Password = Contrasena
                End If
            End With
            Using conx As New SqlClient.SqlConnection(strB.ConnectionString)
                conx.Open()
                Dim strSql = "select name from	sys.databases"
                Dim comm As New SqlClient.SqlCommand(strSql, conx)
                Dim reader As SqlClient.SqlDataReader = comm.ExecuteReader
                While reader.Read
                    ' Each row yields a BaseDatos built with this server, passing the database
                    ' name for both name arguments.
                    Dim bd As New BaseDatos(Me, BaseDatos.TipoBaseDatos.MSSqlServer, reader("name"), reader("name"))
                End While
                conx.Close()
            End Using

        Catch ex As Exception
        End Try

    End Sub

    Public Sub Registrar()
        If Registro Is Nothing Then
            ' Backslashes are replaced because the registry treats them as path separators, so
            ' "PC\SQLEXPRESS" becomes subkey "PC_SQLEXPRESS". The real name is kept in the
            ' "nombre" value.
            Registro = Application.RegistroServidoresBD.CreateSubKey(Nombre.Replace("\", "_"))
        End If
        Registro.SetValue("tipo", If(Me.Tipo = TipoServidor.MSAccess, 0, 1))
        Registro.SetValue("confianza", Confianza)
        If Nombre IsNot Nothing Then
            Registro.SetValue("nombre", Nombre)
        End If

        ' A null user or empty password is skipped, leaving any earlier value in the key as it
        ' was.
        If Usuario IsNot Nothing Then
            Registro.SetValue("usuario", Usuario)
        End If

        If Not String.IsNullOrEmpty(Contrasena) Then
            Registro.SetValue("contraseña", Application.CifrarCadena(Contrasena))
        End If

        ' Each database writes its own settings only after the server key exists.
        For Each baseDatos As BaseDatos In BasesDatos
            baseDatos.Registrar()
        Next
    End Sub
    Private Shared Function obtenerServidores() As ObservableCollection(Of Servidor)
        If _ServidoresBD IsNot Nothing Then
            Return _ServidoresBD
        End If
        _ServidoresBD = New ObservableCollection(Of Servidor)
        ' Each subkey becomes one server, opened writable so property setters can save changes.
        For Each subClave As String In Application.RegistroServidoresBD.GetSubKeyNames
            Dim claveRegistro As RegistryKey = Application.RegistroServidoresBD.OpenSubKey(subClave, True)
            Dim servidor As New Servidor(claveRegistro)
            _ServidoresBD.Add(servidor)
        Next
        ' The cache must already be assigned here. ServidorAccess reads ServidoresBD, which then
        ' returns the cache instead of recursing back into this method.
        If ServidorAccess Is Nothing Then
            Throw New Exception("No se pudo crear el servidor MSAccess")
        End If

        Return _ServidoresBD
    End Function

End Class

Public Class Tabla
    Inherits Base

#Region "Propiedades"
    Public Property Nombre As String
    Public Property BaseDatos As BaseDatos
#End Region

    Public Sub New()
    End Sub
    Public Sub New(ByVal nombre As String, ByVal baseDatos As BaseDatos)
        Me.Nombre = nombre
        Me.BaseDatos = baseDatos
    End Sub
    ''' <summary>
    ''' Returns False without a database; otherwise it connects first so that Conexion can be
    ''' queried.
    ''' </summary>
    Public Function Existe() As Boolean
        If BaseDatos Is Nothing Then
            Return False
        End If
        BaseDatos.Conectar()

        Dim tablas As DataTable
        ' The restriction array leaves the first two positions open and filters on the table name
        ' in the third, so any matching row means the table exists.
        tablas = BaseDatos.Conexion.GetSchema("tables", New String() {Nothing, Nothing, Me.Nombre})
        Return tablas.Rows.Count > 0
    End Function
    Public Function Consulta() As Consulta
        Return New Consulta(Me)
    End Function

End Class

''' <summary>
''' Holds a column with an optional value and operator; both default to Nothing.
''' </summary>
Friend Class Sentencia
    Public Property Columna As String
    Public Property Operador As String
    Public Property Valor As Object
    Public Sub New(ByVal columna As String, Optional Valor As Object = Nothing, Optional operador As String = Nothing)
        Me.Columna = columna
        Me.Valor = Valor
        Me.Operador = operador
    End Sub
End Class
End Namespace
