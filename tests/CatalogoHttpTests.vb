Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports GalviLin.Instalacion
Imports Xunit

Public Class CatalogoHttpTests
    ''' <summary>
    ''' Answers one request for /instalador/aplicacion/&lt;nombre&gt; on 127.0.0.1 with json, as the
    ''' distribution server does, and loads the application from it with CargarHttp.
    ''' </summary>
    Private Shared Function Cargar(nombreFTP As String, json As String) As NodoAplicacion
        ' Binding to port 0 lets the system choose a free port, and stopping the listener releases
        ' it so HttpListener can take it.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = DirectCast(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()

        Using escucha As New HttpListener
            escucha.Prefixes.Add($"http://127.0.0.1:{puerto}/")
            escucha.Start()
            ' The background task answers exactly one request; any path other than the expected
            ' one gets "{}", so a wrong URL shows up as missing data rather than a hang.
            Dim respuesta = Task.Run(Sub()
                                         Dim contexto = escucha.GetContext()
                                         Dim cuerpo = Encoding.UTF8.GetBytes(If(contexto.Request.Url.AbsolutePath = $"/instalador/aplicacion/{nombreFTP}", json, "{}"))
                                         contexto.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
                                         contexto.Response.Close()
                                     End Sub)

            Dim app As New NodoAplicacion("Ventas")
            app.Instalacion.NombreFTP = nombreFTP
            ' Url holds only the host and PuertoHttp the port, so CargarHttp has to build the full
            ' address from both; it runs on this thread while the task answers.
            app.Instalacion.CargarHttp(New Servidor With {.Nombre = "Local", .Url = "127.0.0.1", .PuertoHttp = puerto})
            ' The five-second wait only keeps the task from running past the listener's disposal;
            ' its result is not checked.
            respuesta.Wait(5000)
            Return app
        End Using
    End Function

    <Fact>
    Public Sub CargarHttp_lee_versiones_la_de_defecto_y_si_es_obligada()
        ' The expected values show that the "ver_" prefix is removed for the version name but kept
        ' as its directory, that version_defecto "2.0" picks the matching entry, and that a clave
        ' of "-" becomes Nothing.
        Dim app = Cargar("01app_Ventas", "{""versiones"":[""ver_1.0"",""ver_2.0""],""obligada"":true,""version_defecto"":""2.0"",""clave"":""-""}")

        Assert.Equal({"1.0", "2.0"}, app.Instalacion.Versiones.Select(Function(v) CStr(v.nombre)))
        Assert.Equal("2.0", app.Instalacion.VersionSeleccionada.nombre)
        Assert.Equal("ver_2.0", app.Instalacion.VersionSeleccionada.directorio)
        Assert.True(app.Obligada)
        Assert.Null(app.Clave)
    End Sub

    <Fact>
    Public Sub CargarHttp_sin_version_por_defecto_selecciona_la_primera()
        ' With version_defecto "-", no version matches, so the first one, 3.1, is expected to be
        ' selected.
        Dim app = Cargar("02app_Nomina", "{""versiones"":[""ver_3.1"",""ver_3.2""],""obligada"":false,""version_defecto"":""-"",""clave"":""-""}")

        Assert.Equal("3.1", app.Instalacion.VersionSeleccionada.nombre)
        Assert.False(app.Obligada)
    End Sub
End Class
