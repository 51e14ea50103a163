Imports System.Data.SqlClient
Imports GalviLin.CapaDatos
Imports Microsoft.Win32
Imports Xunit

Public Class BaseDatosTests
    <Fact>
    Public Sub CadenaConexion_de_SqlServer_segun_confianza_del_servidor()
        ' Mono has no OleDb, so the Access string cannot be built here.
        Dim confianza As New SqlConnectionStringBuilder(New BaseDatos(New Servidor("SRV\SQL", True), BaseDatos.TipoBaseDatos.MSSqlServer, "Ventas", "Ventas").CadenaConexion)
        Assert.Equal("SRV\SQL", confianza.DataSource)
        Assert.Equal("Ventas", confianza.InitialCatalog)
        Assert.True(confianza.IntegratedSecurity)

        Dim conLogin As New Servidor With {.Nombre = "SRV", .Tipo = Servidor.TipoServidor.MSSqlServer, .Usuario = "sa"}
        ' The Contrasena setter reaches GalviLin.Application, which cannot load under Mono.
        GetType(Servidor).GetField("_Contrasena", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(conLogin, "clave")
        Dim login As New SqlConnectionStringBuilder(New BaseDatos(conLogin, BaseDatos.TipoBaseDatos.MSSqlServer, "Nomina", "Nomina").CadenaConexion)
        Assert.False(login.IntegratedSecurity)
        Assert.Equal("sa", login.UserID)
        Assert.Equal("clave", login.Password)
        Assert.Equal("Nomina", login.InitialCatalog)
    End Sub

    <Fact>
    Public Sub Registrar_escribe_la_base_bajo_el_servidor_y_se_lee_de_vuelta()
        ' A new GUID under HKCU gives each run its own key, so runs cannot collide with keys left
        ' by earlier runs; the Finally removes the whole tree, and False means a key that was
        ' never created raises nothing.
        Dim ruta = "Software\GalviLinPruebas\" & Guid.NewGuid().ToString()
        Try
            ' Registro is the key the server owns, and Registrar is expected to write the database
            ' as a subkey under it.
            Dim servidor As New Servidor("MSAccess") With {.Registro = Registry.CurrentUser.CreateSubKey(ruta)}
            Dim bd As New BaseDatos(servidor, BaseDatos.TipoBaseDatos.MSSqlServer, "ventas_norte", "Ventas\Norte") With {.Usar = True, .Valido = True}
            bd.Registrar()

            ' Registry key names ignore case, so this lookup succeeds whether the subkey was
            ' created as Ventas_Norte or ventas_norte.
            Dim clave = servidor.Registro.OpenSubKey("Ventas_Norte", True)
            ' The type is stored as the number 1 for MSSqlServer, while the Boolean flags are
            ' stored as the strings "True", so the read-back constructor must parse both forms.
            Assert.Equal(1, clave.GetValue("tipo"))
            Assert.Equal("True", clave.GetValue("usar"))
            Assert.Equal("True", clave.GetValue("valido"))
            Assert.Equal("ventas_norte", clave.GetValue("nombre"))
            Assert.Equal("Ventas\Norte", clave.GetValue("titulo"))

            ' Rebuilds the database from the same key and server, calling Validar before checking
            ' that every written field comes back unchanged.
            Dim leida As New BaseDatos(clave, servidor)
            leida.Validar()
            Assert.Equal(BaseDatos.TipoBaseDatos.MSSqlServer, leida.Tipo)
            Assert.True(leida.Usar)
            Assert.True(leida.Valido)
            Assert.Equal("ventas_norte", leida.Nombre)
            Assert.Equal("Ventas\Norte", leida.Titulo)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(ruta, False)
        End Try
    End Sub

    <Fact>
    Public Sub Tabla_sin_distinguir_mayusculas_y_Comando_con_parametros()
        ' Reads the same table under two spellings: Tabla must ignore case, hand back the same
        ' instance, and add only one entry to Tablas.
        Dim bd As New BaseDatos(New Servidor("SRV", True), BaseDatos.TipoBaseDatos.MSSqlServer, "Ventas", "Ventas")
        Assert.Same(bd.Tabla("Clientes"), bd.Tabla("CLIENTES"))
        Assert.Single(bd.Tablas)

        ' Each parameter is a two-item array holding the name and then the value, and the command
        ' must keep them in the order given.
        Dim comando = bd.Comando("select * from clientes where id = @id and zona = @zona", {New Object() {"@id", 7}, New Object() {"@zona", "norte"}})
        Assert.Equal({"@id", "@zona"}, comando.Parameters.Cast(Of SqlParameter).Select(Function(p) p.ParameterName))
        Assert.Equal({7, "norte"}, comando.Parameters.Cast(Of SqlParameter).Select(Function(p) p.Value))
        Assert.Equal(CommandType.Text, comando.CommandType)
    End Sub
End Class
