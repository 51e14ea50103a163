Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports GalviLin.CapaDatos
Imports System.IO
Imports System.Xml
Imports System.IO.Compression

Namespace Instalacion

    ''' <summary>
    ''' Holds the install state of one NodoAplicacion: what it is called, its price and description,
    ''' the versions available, which version is picked and the download progress. CargarWeb fills
    ''' the descriptive fields. CargarFTP or CargarHttp fills Versiones and VersionDefecto and
    ''' records the server. DescargarZip then uses that server, so one of those two must run first.
    ''' </summary>
    Public Class NodoAplicacionInstalacion
        Inherits Base

        Public Property Aplicacion As NodoAplicacion

        ''' <summary>
        ''' Defaults to True, so an application is marked for install unless the user unticks it.
        ''' </summary>
        Private _Instalar As Boolean = True
        Public Property Instalar As Boolean
            Get
                Return _Instalar
            End Get
            Set(value As Boolean)
                _Instalar = value
                _NCP("Instalar")
            End Set
        End Property

        Private _VersionSeleccionada
        ''' <summary>
        ''' Untyped, so it holds the anonymous version objects from Versiones and callers reach
        ''' .nombre late-bound. The getter falls back in order: explicit choice, then
        ''' VersionDefecto, then the first listed version, then Nothing when the list is empty.
        ''' </summary>
        Public Property VersionSeleccionada
            Get
                If _VersionSeleccionada IsNot Nothing Then
                    Return _VersionSeleccionada
                ElseIf VersionDefecto IsNot Nothing Then
                    Return VersionDefecto
                Else
                    Return Versiones.FirstOrDefault
                End If
            End Get
            Set(value)
                _VersionSeleccionada = value
            End Set
        End Property
        ''' <summary>
        ''' Folder name of the application on the repository server. It is used in every FTP and
        ''' HTTP path below, so it must be set before any Cargar or Descargar call.
        ''' </summary>
        Public Property NombreFTP As String
        Private _Nombre As String
        ''' <summary>
        ''' An empty or null name falls back to Aplicacion.Nombre. With no Aplicacion either, the
        ''' getter returns Nothing.
        ''' </summary>
        Public Property Nombre As String
            Get
                If Not String.IsNullOrEmpty(_Nombre) Then
                    Return _Nombre
                ElseIf Aplicacion IsNot Nothing Then
                    Return Aplicacion.Nombre
                End If
                Return Nothing
            End Get
            Set(value As String)
                _Nombre = value
                _NCP("Nombre")
            End Set
        End Property

        Private _PrecioPublico As Double = 0
        Public Property PrecioPublico As Double
            Get
                Return _PrecioPublico
            End Get
            Set(value As Double)
                _PrecioPublico = value
                _NCP("PrecioPublico")
            End Set
        End Property

        Private _Url As String
        Public Property Url As String
            Get
                Return _Url
            End Get
            Set(value As String)
                _Url = value
                _NCP("Url")
            End Set
        End Property
        Private _IconoInstalador As String = "puzzle"
        Public Property IconoInstalador As String
            Get
                Return _IconoInstalador
            End Get
            Set(value As String)
                ' Icono is derived from this field, so both names go to _NCP to keep bound views
                ' in step.
                _IconoInstalador = value
                _NCP("IconoInstalador")
                _NCP("Icono")
            End Set
        End Property

        Private _Descripcion As String
        Public Property Descripcion As String
            Get
                Return _Descripcion
            End Get
            Set(value As String)
                _Descripcion = value
                _NCP("Descripcion")
            End Set
        End Property

        ''' <summary>
        ''' Filled outside these methods. The lists start empty and are never Nothing.
        ''' </summary>
        Public Property ArchivosRegistrarCOM As New List(Of NodoArchivo)
        Public Property ArchivosRegistrarNET As New List(Of NodoArchivo)
        ''' <summary>
        ''' Set by DescargarZip from the size query. BProgreso counts bytes read, so together they
        ''' drive PorcentajeProgreso.
        ''' </summary>
        Public Property BTamaño As Double
        Public Property BProgreso As Integer
        Public Property InstalacionesBD As New ObservableCollection(Of BaseDatosInstalacion)

        ''' <summary>
        ''' Builds a 48-pixel icon URL from the icon name. An empty name gives the "puzzle" image,
        ''' the same as the field's default.
        ''' </summary>
        Public ReadOnly Property Icono As Uri
            Get
                If Not String.IsNullOrEmpty(_IconoInstalador) Then
                    Return New Uri($"http://img.icons8.com/color-glass/48/000000/{_IconoInstalador}.png")
                End If
                Return New Uri("http://img.icons8.com/color-glass/48/000000/puzzle.png")
            End Get
        End Property

        Private _Preparada As Boolean = False
        ''' <summary>
        ''' Read-only from outside. It only becomes True through PrepararInstalacion.
        ''' </summary>
        Public ReadOnly Property Preparada As Boolean
            Get
                Return _Preparada
            End Get
        End Property

        ''' <summary>
        ''' Returns a fraction from 0 to 1, not a percentage. For example, 512 bytes read of 2048
        ''' gives 0.25. A zero size returns 0, which avoids dividing by zero.
        ''' </summary>
        Public ReadOnly Property PorcentajeProgreso As Double
            Get
                If BTamaño = 0 Then
                    Return 0
                ElseIf BProgreso = 0 Then
                    Return 0
                Else
                    Return BProgreso / BTamaño
                End If
            End Get
        End Property

        ''' <summary>
        ''' Each item is an anonymous object with directorio (the server folder, e.g. "ver_1.3") and
        ''' nombre (that folder minus its four-character prefix, e.g. "1.3").
        ''' </summary>
        Public ReadOnly Property Versiones As New ObservableCollection(Of Object)
        ''' <summary>
        ''' Has no setter. It is assigned through the backing field _VersionDefecto in CargarHttp
        ''' and cargarConfiguracionFtp, and stays Nothing when no listed version matches.
        ''' </summary>
        Public ReadOnly Property VersionDefecto
        Private WithEvents Cliente As New WebClient
        ''' <summary>
        ''' The server last loaded from. DescargarZip and tamañoZip read its type, address, ports
        ''' and credentials from here.
        ''' </summary>
        Private servidorActual As Servidor

        Public Sub New(aplicacion As NodoAplicacion)
            Me.Aplicacion = aplicacion
        End Sub

        ''' <summary>
        ''' Fetches the application record asynchronously and returns at once. It does nothing when
        ''' there is no Aplicacion or no Clave. Each call makes a fresh WebClient so handlers from
        ''' earlier calls are not reused.
        ''' </summary>
        Public Sub CargarWeb()
            If Aplicacion Is Nothing Then
                Return
            End If
            If String.IsNullOrEmpty(Aplicacion.Clave) Then
                Return
            End If
            Dim direccion As New Uri($"{Application.UrlDatos}:10000/aplicacion/{Aplicacion.Clave}")
            Cliente = New WebClient
            Cliente.Encoding = Encoding.UTF8
            AddHandler Cliente.DownloadStringCompleted,
                Sub(sender As Object, e As DownloadStringCompletedEventArgs)
                    ' Reading e.Result throws when the download failed. That exception, a parse
                    ' error, or a record with an "error" key all leave the current values
                    ' unchanged.
                    Try
                        Dim json As JObject = JObject.Parse(e.Result)
                        If json.ContainsKey("error") Then
                            Return
                        End If
                        ' Assigning through the properties, not the fields, makes each change go
                        ' through _NCP.
                        Me.Nombre = json("nombre")
                        PrecioPublico = json("precio_publico")
                        Url = json("url")
                        IconoInstalador = json("icono_instalador")
                        Descripcion = json("descripcion")
                    Catch ex As Exception

                    End Try
                End Sub
            Cliente.DownloadStringAsync(direccion)
        End Sub

        Public Sub CargarFTP(servidor As Servidor)
            ' Versions must load first: cargarConfiguracionFtp looks VersionDefecto up by name
            ' among Versiones.
            cargarVersionesFtp(servidor)
            cargarConfiguracionFtp(servidor)
            Me.servidorActual = servidor
        End Sub

        Public Sub CargarHttp(servidor As Servidor)
            ' A synchronous call that blocks until the server answers. One JSON reply carries the
            ' version list, Obligada, the default version and the key.
            Dim webCliente As New WebClient
            webCliente.Encoding = Encoding.UTF8
            Dim direccion As String = $"http://{servidor.Url}:{servidor.PuertoHttp}/instalador/aplicacion/{NombreFTP}"
            Dim json As String = webCliente.DownloadString(direccion)
            Dim rta As JObject = JObject.Parse(json)
            Dim listaVersiones As JToken = rta("versiones")
            For Each ver As JToken In listaVersiones
                Dim version As String = ver
                ' Every listed name is assumed to carry a four-character prefix. A name shorter
                ' than four characters makes Substring throw. Unlike the FTP listing, nothing is
                ' filtered here.
                Me.Versiones.Add(New With {.directorio = version, .nombre = version.Substring(4, version.Length - 4)})
            Next
            Me.Aplicacion.Obligada = rta("obligada")
            Dim version_defecto As String = rta("version_defecto")
            ' Both "" and "-" stand for no default version. The name match below ignores case, so
            ' "v1" selects a version named "V1".
            If {"", "-"}.Contains(version_defecto) Then
                version_defecto = Nothing
            End If
            _VersionDefecto = Me.Versiones.Where(Function(version) UCase(version.nombre) = UCase(version_defecto)).FirstOrDefault
            Dim clave As JToken = rta("clave")
            ' Like the default version, "" or "-" leaves the existing Aplicacion.Clave in place.
            If Not {"", "-"}.Contains(clave) Then
                Me.Aplicacion.Clave = clave
            End If
            Me.servidorActual = servidor
        End Sub

        ''' <summary>
        ''' Only raises the flag and notifies. No download or file work happens here.
        ''' </summary>
        Public Sub PrepararInstalacion()
            _Preparada = True
            _NCP("Preparada")
        End Sub

        Private Sub cargarVersionesFtp(servidor As Servidor)
            Dim request As WebRequest = WebRequest.Create($"ftp://{servidor.Url}:{servidor.PuertoFtp}/{NombreFTP}/")
            ' NLST returns bare names, one per CRLF-separated line. Only entries beginning with
            ' "ver_" count as versions, so a folder such as "defecto" is ignored.
            request.Method = "NLST"
            request.Credentials = New NetworkCredential(servidor.Usuario, servidor.Contraseña)
            Dim response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(responseStream)
            Dim content As String = reader.ReadToEnd()
            response.Close()
            Dim carpetas() = content.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            carpetas = carpetas.Where(Function(n) n.StartsWith("ver_")).ToArray
            For Each version As String In carpetas
                Me.Versiones.Add(New With {.directorio = version, .nombre = version.Substring(4, version.Length - 4)})
            Next
        End Sub

        Private Sub cargarConfiguracionFtp(servidor As Servidor)
            ' config.rt is XML whose root element carries the Obligada, Clave and VersionDefecto
            ' attributes.
            Dim request As WebRequest = WebRequest.Create($"ftp://{servidor.Url}:{servidor.PuertoFtp}/{NombreFTP}/config.rt")
            request.Method = "RETR"
            request.Credentials = New NetworkCredential(servidor.Usuario, servidor.Contraseña)
            Dim response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(responseStream)
            Dim content As String = reader.ReadToEnd()
            response.Close()
            Dim doc As New XmlDocument()
            ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
            ' downloaded text.
            doc.XmlResolver = Nothing
            doc.LoadXml(content)
            Me.Aplicacion.Obligada = doc.DocumentElement.GetAttribute("Obligada")
            Dim clave As String = doc.DocumentElement.GetAttribute("Clave")
            If Not {"", "-"}.Contains(clave) Then
                Me.Aplicacion.Clave = clave
            End If
            Dim version_defecto As String = doc.DocumentElement.GetAttribute("VersionDefecto")
            If Not {"", "-"}.Contains(version_defecto) Then
                ' This match is case-sensitive, unlike the one in CargarHttp.
                _VersionDefecto = Me.Versiones.Where(Function(ver) ver.nombre = version_defecto).FirstOrDefault
            End If
        End Sub

        ''' <summary>
        ''' Downloads the chosen version's package into memory, updating progress byte by byte. It
        ''' then loads config.xrt from the archive into Aplicacion through CargarXml. The returned
        ''' ZipArchive stays open over the in-memory stream, and the caller disposes it.
        ''' </summary>
        Public Function DescargarZip() As ZipArchive
            ' Fixes the fallback choice as the explicit selection, so later reads see the same
            ' version even if the defaults change.
            If _VersionSeleccionada Is Nothing Then
                Me.VersionSeleccionada = VersionDefecto
            End If
            ' The size is queried before the download so PorcentajeProgreso has a total from the
            ' first byte onward.
            Me.Aplicacion.Instalacion.BTamaño = tamañoZip()
            Me.Aplicacion.Instalacion.BProgreso = 0
            ' With no version at all, the package comes from the "defecto" folder instead of a
            ' "ver_" folder.
            Dim carpetaVersion As String = If(Me.VersionSeleccionada Is Nothing, "defecto", $"ver_{Me.VersionSeleccionada.nombre}")
            Dim request As WebRequest = Nothing
            ' Any server type other than Http is reached over FTP, where the package file is
            ' Instalador.zrt inside the version folder.
            If servidorActual.Tipo = Servidor.TipoServidor.Http Then
                Dim direccion As String = $"http://{servidorActual.Url}:{servidorActual.PuertoHttp}/instalador/repositorio/{NombreFTP}/{carpetaVersion}"
                request = WebRequest.Create(direccion)
                request.Method = "GET"
            Else
                Dim direccion As String = $"ftp://{servidorActual.Url}:{servidorActual.PuertoFtp}/{NombreFTP}/{carpetaVersion}/Instalador.zrt"
                request = WebRequest.Create(direccion)
                request.Method = "RETR"
                request.Credentials = New NetworkCredential(servidorActual.Usuario, servidorActual.Contraseña)
            End If
            Dim response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim memStream As New MemoryStream
            Dim b As Integer = responseStream.ReadByte
            ' One increment per byte read, so BProgreso ends equal to the number of bytes
            ' downloaded.
            While b > -1
                memStream.WriteByte(b)
                b = responseStream.ReadByte
                Me.Aplicacion.Instalacion.BProgreso += 1
            End While

            Dim archive As New ZipArchive(memStream)
            ' The package must contain config.xrt at its root. Otherwise entry is Nothing and Open
            ' throws.
            Dim entry As ZipArchiveEntry = archive.GetEntry("config.xrt")
            Dim default_stream As Stream = entry.Open()
            Dim read_stream As New StreamReader(default_stream)
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            Dim doc_str As String = read_stream.ReadToEnd
            doc.LoadXml(doc_str)
            default_stream.Close()
            read_stream.Close()

            ' Picks the Aplicacion element whose Nombre attribute equals the application's name.
            ' With no match, CargarXml receives Nothing.
            Dim elementoAplicacion As XmlElement = doc.GetElementsByTagName("Aplicacion").Cast(Of XmlElement).Where(Function(ele) ele.GetAttribute("Nombre") = Me.Aplicacion.Nombre).FirstOrDefault

            Me.Aplicacion.CargarXml(elementoAplicacion)

            response.Close()
            response.Dispose()
            Return archive
        End Function
        'Version Provisional
        Public Function _DescargarZip(servidor As String, usuario As String, contraseña As String) As ZipArchive
            Dim carpetaVersion As String = If(Me.VersionSeleccionada Is Nothing, "defecto", $"ver_{Me.VersionSeleccionada.nombre}")
            Dim request As WebRequest = WebRequest.Create($"ftp://{servidor}/{NombreFTP}/{carpetaVersion}/Instalador.zrt")
            request.Method = "RETR"
            request.Credentials = New NetworkCredential(usuario, contraseña)
            Dim response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim memStream As New MemoryStream
            Me.Aplicacion.Instalacion.BProgreso = 0
            Dim b As Integer = responseStream.ReadByte
            While b > -1
                memStream.WriteByte(b)
                b = responseStream.ReadByte
                Me.Aplicacion.Instalacion.BProgreso += 1
            End While

            Dim archive As New ZipArchive(memStream)
            Dim entry As ZipArchiveEntry = archive.GetEntry("config.xrt")
            Dim default_stream As Stream = entry.Open()
            Dim read_stream As New StreamReader(default_stream)
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            Dim doc_str As String = read_stream.ReadToEnd
            doc.LoadXml(doc_str)
            default_stream.Close()
            read_stream.Close()

            Dim elementoAplicacion As XmlElement = doc.GetElementsByTagName("Aplicacion").Cast(Of XmlElement).Where(Function(ele) ele.GetAttribute("Nombre") = Me.Aplicacion.Nombre).FirstOrDefault

            Me.Aplicacion.CargarXml(elementoAplicacion)

            Return archive
        End Function

        ''' <summary>
        ''' Asks the server for the package size without downloading it: HEAD over HTTP, SIZE over
        ''' FTP. An HTTP status other than OK returns -1.
        ''' </summary>
        Private Function tamañoZip() As Integer
            Dim carpetaVersion As String = If(Me.VersionSeleccionada Is Nothing, "defecto", $"ver_{Me.VersionSeleccionada.nombre}")
            If servidorActual.Tipo = Servidor.TipoServidor.Http Then
                Dim direccion As String = $"http://{servidorActual.Url}:{servidorActual.PuertoHttp}/instalador/repositorio/{NombreFTP}/{carpetaVersion}"
                Dim request As HttpWebRequest = WebRequest.Create(direccion)
                request.Method = "HEAD"
                Dim response As HttpWebResponse = request.GetResponse()
                If response.StatusCode = HttpStatusCode.OK Then
                    Dim longitud As Long = response.ContentLength
                    response.Close()
                    response.Dispose()
                    Return longitud
                End If
                Return -1
            Else
                Dim request As WebRequest = WebRequest.Create($"ftp://{servidorActual.Url}:{servidorActual.PuertoFtp}/{NombreFTP}/{carpetaVersion}/Instalador.zrt")
                request.Method = "SIZE"
                request.Credentials = New NetworkCredential(servidorActual.Usuario, servidorActual.Contraseña)
                Dim response As WebResponse = request.GetResponse()
                Dim responseStream As Stream = response.GetResponseStream()
                Dim reader As StreamReader = New StreamReader(responseStream)
                Dim content As String = reader.ReadToEnd()
                response.Close()
                Return response.ContentLength
            End If
        End Function

    End Class

    ''' <summary>
    ''' Shared base for tree nodes: a name plus an install flag that defaults to True.
    ''' </summary>
    Public MustInherit Class Nodo
        Inherits Base

        Public Property Nombre As String
        Public Property Instalar As Boolean = True
    End Class

    ''' <summary>
    ''' A file in the install tree. The flags control COM or .NET registration and overwriting, and
    ''' Tamaño holds a size in bytes.
    ''' </summary>
    Public Class NodoArchivo
        Inherits NodoFichero

        Public Property RegistrarCOM As Boolean
        Public Property RegistrarNET As Boolean
        Public Property SobreEscribir As Boolean
        Public Property Tamaño As Long

        Public Sub New(aplicacion As NodoAplicacion, nodoContenedor As Nodo, nombre As String)
            ' After the base constructor runs, the same three values are assigned again through
            ' this class's properties.
            MyBase.New(aplicacion, nodoContenedor, nombre)
            Me.Aplicacion = aplicacion
            Me.NodoContenedor = nodoContenedor
            Me.Nombre = nombre
        End Sub

    End Class

    ''' <summary>
    ''' Adds no members. The separate type only marks a file as a dependency.
    ''' </summary>
    Public Class NodoDependencia
        Inherits NodoArchivo

        Public Sub New(aplicacion As NodoAplicacion, nodoContenedor As Nodo, nombre As String)
            MyBase.New(aplicacion, nodoContenedor, nombre)
        End Sub

    End Class

End Namespace
