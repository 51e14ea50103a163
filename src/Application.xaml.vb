Imports System.Collections.ObjectModel
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Xml
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports GalviLin.Ventana
Imports GalviLin.Instalacion
Imports Microsoft.Win32

''' <summary>
''' Installer entry point and shared state. Startup shows a loading window on its own thread while
''' it fills Aplicaciones, either from a local package or from the first server that answers. The
''' shared properties keep what startup found: the chosen server, the install type, the package path
''' and the registry keys.
''' </summary>
Class Application
    Inherits System.Windows.Application

    Public Shared Property Apps As New ObservableCollection(Of InstalacionAplicacion)
    ''' <summary>
    ''' Set by prepararLocal to the package found in the current directory. Zip() later reopens this
    ''' path with a file stream of its own.
    ''' </summary>
    Public Shared Property ArchivoZip As String
    ''' <summary>
    ''' prepararLocal fills this from the package, or prepararHttp/prepararFTP fill it from a
    ''' server. A server that fails partway has its entries removed again, so only one source's
    ''' nodes remain.
    ''' </summary>
    Public Shared Property Aplicaciones As New ObservableCollection(Of NodoAplicacion)
    ''' <summary>
    ''' cargar_Asc keeps the loading window open and refreshing for as long as this stays True.
    ''' </summary>
    Public Shared Property Cargando As Boolean
    ''' <summary>
    ''' cargar_Asc copies this text into the loading window's title every 100 ms, so assigning it
    ''' from the startup thread is enough to update the display.
    ''' </summary>
    Public Shared Property LeyendaCarga As String = "Cargando ..."
    Public Shared Property TipoInstalacion As String = "Instalación Remota"

    ''' <summary>
    ''' Opened for writing on first use and cached, so later reads return the same open key. If the
    ''' subkey is missing it is created instead of returning Nothing.
    ''' </summary>
    Public Shared ReadOnly Property RegistroBRIVETIA As RegistryKey
        Get

            If Not IsNothing(_RegistroBRIVETIA) Then Return _RegistroBRIVETIA

            'Se combierte la llave de solo lectura, a lectura-escritura.
            ' A 32-bit Windows has no WOW6432Node; its SOFTWARE key holds the same entries.
            Dim wow6432Node = If(Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node", True), Registry.LocalMachine.OpenSubKey("SOFTWARE", True))

            _RegistroBRIVETIA = wow6432Node.OpenSubKey("BRIVETIA", True)
            If _RegistroBRIVETIA Is Nothing Then _RegistroBRIVETIA = wow6432Node.CreateSubKey("BRIVETIA")

            Return _RegistroBRIVETIA
        End Get
    End Property
    Private Shared _RegistroBRIVETIA As RegistryKey

    ''' <summary>
    ''' Same open-or-create pattern, one level below RegistroBRIVETIA. Reading it therefore opens or
    ''' creates the parent key first if that hasn't happened yet.
    ''' </summary>
    Public Shared ReadOnly Property RegistroServidoresBD As RegistryKey
        Get

            If Not IsNothing(_RegistroServidoresBD) Then Return _RegistroServidoresBD

            _RegistroServidoresBD = RegistroBRIVETIA.OpenSubKey("ServidoresBD", True)
            If _RegistroServidoresBD Is Nothing Then _RegistroServidoresBD = RegistroBRIVETIA.CreateSubKey("ServidoresBD")

            Return _RegistroServidoresBD
        End Get
    End Property
    Private Shared _RegistroServidoresBD As RegistryKey

    Public Shared ReadOnly Property RegistroHCAI As RegistryKey
        Get

            If Not IsNothing(_RegistroHCAI) Then Return _RegistroHCAI

            _RegistroHCAI = RegistroBRIVETIA.OpenSubKey("HCAI", True)
            If _RegistroHCAI Is Nothing Then _RegistroHCAI = RegistroBRIVETIA.CreateSubKey("HCAI")

            Return _RegistroHCAI
        End Get
    End Property
    Private Shared _RegistroHCAI As RegistryKey

    ''' <summary>
    ''' A value assigned through the setter always wins. Without one, the result is rebuilt on every
    ''' read by probing the disk, giving a fixed subfolder of the folder found by
    ''' obtenerRutaComercial, or "" when that folder isn't found.
    ''' </summary>
    Public Shared Property RutaInstalacion() As String
        Get
            If Not String.IsNullOrEmpty(_RutaInstalacion) Then Return _RutaInstalacion

            Dim ruta = obtenerRutaComercial()
            If Not String.IsNullOrEmpty(ruta) Then Return Path.Combine(ruta, "GaltaTra")

            Return ""
        End Get
        Set(ByVal value As String)
            _RutaInstalacion = value
        End Set
    End Property
    Private Shared _RutaInstalacion As String

    ''' <summary>
    ''' Created on the cargar_Asc thread. When it exists, Startup's error handler hands the error
    ''' message to it through _SYC rather than showing it directly.
    ''' </summary>
    Private ventana As vnaCarga

    ''' <summary>
    ''' Fetched once and cached, so its order is the order in which Startup tries servers. Any
    ''' failure (1-second timeout, bad JSON, or an element that isn't an object so DirectCast
    ''' throws) yields the built-in two-entry list. Because Startup probes the hosts first, UrlDatos
    ''' may already point at the backup host when this runs.
    ''' </summary>
    Public Shared ReadOnly Property Servidores As List(Of Servidor)
        Get
            If _Servidores IsNot Nothing Then Return _Servidores

            Try
                Dim url = String.Format("{0}:10000/servidores", UrlDatos)
                Dim req As WebRequest = WebRequest.Create(url)
                req.Timeout = 1000
                Dim texto As String
                Dim arr As JArray

                Using st As Stream = req.GetResponse.GetResponseStream()
                    Using sr As StreamReader = New StreamReader(st)
                        texto = sr.ReadToEnd()
                    End Using
                End Using

                arr = JArray.Parse(texto)

                _Servidores = arr.Select(Function(server) New Servidor(DirectCast(server, JObject))).ToList()
            Catch ex As Exception
                ' Fallback order matters: the Http server is tried first, then the Ftp one.
                _Servidores = New List(Of Servidor) From {
                    New Servidor With {
                        .Nombre = "Servidor Principal",
                        .Tipo = Servidor.TipoServidor.Http,
                        .Url = "datos-central.example",
                        .Usuario = "usuario_remoto",
                        .Contraseña = "<CONTRASEÑA_SERVIDOR_PRINCIPAL>",
                        .PuertoFtp = 8400,
                        .PuertoHttp = 10000
                        },
                    New Servidor With {
                        .Nombre = "Servidor Alterno",
                        .Tipo = Servidor.TipoServidor.Ftp,
                        .Url = "ftp-instalador.example",
                        .Usuario = "instalador@correo.example",
                        .Contraseña = "<CONTRASEÑA_SERVIDOR_ALTERNO>",
                        .PuertoFtp = 21,
                        .PuertoHttp = 80
                        }
                    }
            End Try

            Return _Servidores
        End Get
    End Property
    Private Shared _Servidores As List(Of Servidor)

    Public Shared ReadOnly Property UrlDatos As String
        Get
            Return _UrlDatos
        End Get
    End Property
    ''' <summary>
    ''' Replaced by Startup only when the first host gives no answer and the backup host does.
    ''' </summary>
    Private Shared _UrlDatos As String = "http://datos-central.example"

    Public Shared ReadOnly Property ServidorSeleccionado As Servidor
        Get
            Return _ServidorSeleccionado
        End Get
    End Property
    Private Shared _ServidorSeleccionado As Servidor

    ''' <summary>
    ''' The resolver is registered before anything else is created, so assemblies shipped as
    ''' embedded resources can load when vnaInstalacion or this class first needs them.
    ''' </summary>
    <STAThread>
    Public Shared Sub main()
        Try
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve


            Dim app = New Application()
            app.Run(New GalviLin.Ventana.vnaInstalacion())
        Catch ex As Exception
            MsgBox(String.Format("main: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Order: start the loading window, handle the command-line case, probe the data host, then
    ''' load from a local package or from remote servers. Any exception ends the process after a
    ''' message box.
    ''' </summary>
    Private Sub Me_StartUp(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Try
            Cargando = True
            ' The thread is STA because it creates a WPF window. It is a background thread so it
            ' can't keep the process alive after the main window closes.
            Dim thread As New Threading.Thread(AddressOf cargar_Asc)
            thread.SetApartmentState(Threading.ApartmentState.STA)
            thread.IsBackground = True
            thread.Start()

            ' Any command-line argument stops the loading display and shows vnaArchivo modally.
            ' End then terminates the process, so no server or package loading runs.
            If e.Args.Length > 0 Then
                Cargando = False
                Dim vna = New vnaArchivo()
                vna.ShowDialog()
                End
            End If

            Dim texto As String

            ' The response body is thrown away. The probe only decides which base URL _UrlDatos
            ' holds, and if both hosts fail the default is kept.
            Try
                Dim urlHttp = "http://datos-central.example:10000"
                Dim reqh As WebRequest = WebRequest.Create(urlHttp)
                reqh.Timeout = 1000
                Using st As Stream = reqh.GetResponse.GetResponseStream()
                    Using sr As StreamReader = New StreamReader(st)
                        texto = sr.ReadToEnd()
                    End Using
                End Using
            Catch exH As Exception
                Try
                    Dim urlHttp2 = "http://servidor-respaldo.example:10000"
                    Dim reqh2 As WebRequest = WebRequest.Create(urlHttp2)
                    reqh2.Timeout = 1000
                    Using st As Stream = reqh2.GetResponse.GetResponseStream()
                        Using sr As StreamReader = New StreamReader(st)
                            texto = sr.ReadToEnd()
                            ' Switched only after the backup host's body was read in full.
                            _UrlDatos = "http://servidor-respaldo.example"
                        End Using
                    End Using
                Catch exH2 As Exception
                End Try


            End Try

            ' A package in the current directory takes precedence. The version check and the whole
            ' server list are then skipped.
            Dim rutaZip As String = Path.Combine(Directory.GetCurrentDirectory, "Instalador.zrt")
            If File.Exists(rutaZip) Then
                prepararLocal(rutaZip)
                TipoInstalacion = "Instalación Local"
            Else
                Try
                    Dim url = String.Format("{0}:10000/instalador/version", _UrlDatos)
                    Dim req As WebRequest = WebRequest.Create(url)
                    req.Timeout = 1000

                    Using st As Stream = req.GetResponse.GetResponseStream()
                        Using sr As StreamReader = New StreamReader(st)
                            texto = sr.ReadToEnd()
                        End Using
                    End Using

                    Dim json = JObject.Parse(texto)
                    Dim versionPermitida = Val(json("ultima_permitida"))
                    Dim versionVigente = Val(json("vigente"))

                    Dim validadorVersionAppCurrent = Assembly.GetEntryAssembly.GetName.Version

                    Dim versionAppCurrent = Val(String.Format("{0}{1}{2}{3}", validadorVersionAppCurrent.Major, validadorVersionAppCurrent.Minor, validadorVersionAppCurrent.Build, validadorVersionAppCurrent.MinorRevision))
                    If versionAppCurrent < versionPermitida Then
                        MsgBox("Este instalador esta obsoleto, descargue la versión mas nueva.")
                        End
                    Else
                        If versionAppCurrent < versionVigente Then
                            MsgBox("Este instalador esta obsoleto, descargue la versión mas nueva.")
                        End If
                    End If

                Catch ex As Exception
                End Try

                ' Servers are tried in list order, and the first one whose loader returns True is
                ' kept. A failed server leaves Aplicaciones as it found it.
                For Each servidor In Servidores
                    LeyendaCarga = String.Format("Conectando con {0}: {1}", servidor.Nombre, servidor.Url)
                    If prepararRemoto(servidor) Then
                        LeyendaCarga = String.Format("Cargando datos desde {0}: {1}", servidor.Nombre, servidor.Url)
                        _ServidorSeleccionado = servidor
                        Exit For
                    End If
                Next

                ' Reaches the outer catch below, which shows the message and ends the process.
                If ServidorSeleccionado Is Nothing Then Throw New Exception("No se pudo conectar con ningún servidor.")

                TipoInstalacion = String.Format("Instalación Remota ({0})", ServidorSeleccionado.Nombre)
            End If


        Catch ex As Exception
            If ventana IsNot Nothing Then
                ventana._SYC(Sub()
                                 MsgBox(String.Format("Me_StartUp: {0}", ex.Message))
                                 End
                             End Sub)
            Else
                MsgBox(String.Format("Me_StartUp: {0}", ex.Message))
                End
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on names starting with one of the listed prefixes; anything else returns Nothing
    ''' so normal resolution decides. The simple name before the first comma plus ".dll" is matched
    ''' against the endings of embedded resource names. For example, "Newtonsoft.Json, Version=..."
    ''' looks for a resource ending in "Newtonsoft.Json.dll". If no resource matches, the stream
    ''' access throws, and the catch shows a message and returns Nothing.
    ''' </summary>
    Private Shared Function CurrentDomain_AssemblyResolve(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
        Try
            Dim assemblyFilename As String

            If args.Name.StartsWith("ICSharpCode.AvalonEdit") OrElse
                   args.Name.StartsWith("IronPython") OrElse
                   args.Name.StartsWith("IronPython.Modules") OrElse
                   args.Name.StartsWith("IronPython.SQLite") OrElse
                   args.Name.StartsWith("IronPython.Wpf") OrElse
                   args.Name.StartsWith("Microsoft.Dynamic") OrElse
                   args.Name.StartsWith("Microsoft.Scripting") OrElse
                   args.Name.StartsWith("Microsoft.Scripting.Metadata") OrElse
                   args.Name.StartsWith("Newtonsoft.Json") OrElse
                   args.Name.StartsWith("System.Management.Automation") Then


                Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                assemblyFilename = args.Name.Substring(0, args.Name.IndexOf(","c)) + ".dll"

                Dim resourceName As String = executingAssembly.GetManifestResourceNames().FirstOrDefault(Function(s) s.EndsWith(assemblyFilename))
                Using stream As System.IO.Stream = executingAssembly.GetManifestResourceStream(resourceName)
                    ' The buffer is sized to the whole resource and filled by a single Read, then
                    ' loaded from bytes rather than from a file.
                    Dim block As Byte() = New Byte(CType(stream.Length - 1, Integer)) {}
                    stream.Read(block, 0, block.Length)
                    Return System.Reflection.Assembly.Load(block)
                End Using
            End If

            Return Nothing
        Catch ex As Exception
            MsgBox(String.Format("CurrentDomain_AssemblyResolve :{0}", ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs on the STA thread started by Startup. The window belongs to this thread, so DoEvents
    ''' pumps its messages between 100 ms sleeps. The loop ends and the window closes once Cargando
    ''' becomes False.
    ''' </summary>
    Private Sub cargar_Asc()
        ventana = New vnaCarga()
        ventana.Show()

        While Application.Cargando
            ventana.Titulo.Text = LeyendaCarga
            Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        End While

        ventana.Close()
    End Sub

    ''' <summary>
    ''' Reads the XML entry config.xrt inside the package and builds one NodoAplicacion per
    ''' Aplicacion element. A missing entry leaves config as Nothing, and the resulting exception
    ''' reaches Startup's handler. This file stream closes when the Using ends, independently of
    ''' Zip().
    ''' </summary>
    Private Sub prepararLocal(archivo As String)
        ArchivoZip = archivo

        Using fileStream As New FileStream(ArchivoZip, FileMode.Open)
            Dim zip = New ZipArchive(fileStream)

            Dim config = zip.GetEntry("config.xrt")

            Dim stream = config.Open()
            Dim reader = New StreamReader(stream)

            Dim configuraciones = New XmlDocument
            configuraciones.LoadXml(reader.ReadToEnd)

            stream.Close()
            reader.Close()

            Dim nodos = configuraciones.GetElementsByTagName("Aplicacion")

            For Each nodo_configurado In nodos
                Aplicaciones.Add(NodoFichero.CrearAplicacionXML(nodo_configurado))
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Only Http-type servers go to the HTTP loader; every other type is treated as FTP.
    ''' </summary>
    Private Function prepararRemoto(servidor As Servidor) As Boolean
        If servidor.Tipo = Servidor.TipoServidor.Http Then Return prepararHttp(servidor)
        Return prepararFTP(servidor)
    End Function

    ''' <summary>
    ''' inicio records how many nodes existed before this server, so a failure can remove exactly
    ''' what this call added. Each array entry must look like digits, then "app_", then the name.
    ''' For example, "12app_ventas" yields the node name "ventas".
    ''' </summary>
    Private Function prepararHttp(servidor As Servidor) As Boolean
        Dim inicio = Aplicaciones.Count
        Try
            Dim url = String.Format("http://{0}:{1}/instalador/aplicaciones", servidor.Url, servidor.PuertoHttp)
            Dim texto = servidor.ObtenerCadena(url)

            Dim arr = JArray.Parse(texto)

            For Each app In arr
                Dim pattern = "\d+app_(.*)"
                Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex(pattern)
                Dim match = reg.Match(app)
                If Not match.Success Then
                    MsgBox(String.Format("Ocurrión un error interno en: {0}, se intentará conectar con otro servidor.", servidor.Nombre))
                    ' Leaves the Try without reaching Return True, so a malformed entry falls
                    ' through to the rollback below and the next server is tried.
                    Exit Try
                End If
                Dim nombre_plan = match.Groups(1).Value
                ' The node is added before CargarHttp runs, so if loading throws, the rollback
                ' also removes this partly loaded node.
                Dim nodoApp As New NodoAplicacion(nombre_plan)
                Aplicaciones.Add(nodoApp)
                nodoApp.Instalacion.NombreFTP = app
                nodoApp.Instalacion.CargarHttp(servidor)
            Next

            Return True
        Catch ex As Exception
        End Try

        ' What this server added before failing is taken out, so the next server starts clean.
        While Aplicaciones.Count > inicio : Aplicaciones.RemoveAt(inicio) : End While
        Return False
    End Function

    ''' <summary>
    ''' If the listing request fails, the call returns False before anything is added, so no
    ''' rollback is needed there.
    ''' </summary>
    Private Function prepararFTP(servidor As Servidor) As Boolean
        Dim req As WebRequest = WebRequest.Create(String.Format("ftp://{0}:{1}/", servidor.Url, servidor.PuertoFtp))
        req.Method = WebRequestMethods.Ftp.ListDirectory
        req.Credentials = New NetworkCredential(servidor.Usuario, servidor.Contraseña)

        Dim res As WebResponse
        Dim inicio = Aplicaciones.Count
        Try
            res = req.GetResponse
        Catch ex As Exception
            Return False
        End Try

        Try
            Dim stream = res.GetResponseStream()
            Dim reader = New StreamReader(stream)
            Dim content = reader.ReadToEnd()

            ' Matches digits, one or more "app_", then letters captured as nombre. For example,
            ' "03app_Nomina" yields "Nomina". Lines that don't match are dropped.
            Dim pattern = "[0-9]+(app_)+(?<nombre>[a-zA-Z]+)"

            Dim carpetas = content.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList()

            carpetas = carpetas.Where(Function(n)
                                          Dim match = Text.RegularExpressions.Regex.Match(n, pattern)
                                          Return match.Success
                                      End Function).ToList()

            ' Sorting is by text, not by number, so "10app_a" comes before "2app_b".
            carpetas = carpetas.OrderBy(Function(n) n).ToList()

            For Each carpeta In carpetas

                Dim match = Text.RegularExpressions.Regex.Match(carpeta, pattern)

                Dim nombre_plan = match.Groups("nombre").Value
                Dim nodoApp As New NodoAplicacion(nombre_plan)
                Aplicaciones.Add(nodoApp)
                nodoApp.Instalacion.NombreFTP = carpeta
                nodoApp.Instalacion.CargarFTP(servidor)
            Next

            Return True
        Catch ex As Exception
            ' Removes only the nodes this server added. The Finally closes the response on both
            ' the success and failure paths.
            While Aplicaciones.Count > inicio : Aplicaciones.RemoveAt(inicio) : End While
            Return False
        Finally
            res.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opened once and cached. The file stream behind it stays open for as long as the archive is
    ''' in use.
    ''' </summary>
    Private Shared _Zip As ZipArchive
    Public Shared Function Zip() As ZipArchive
        If _Zip IsNot Nothing Then Return _Zip

        ' Returns Nothing when no package was found; a Nothing path also fails File.Exists.
        If Not File.Exists(ArchivoZip) Then Return Nothing

        Dim fileStream As New FileStream(ArchivoZip, FileMode.Open)
        _Zip = New ZipArchive(fileStream)

        Return _Zip
    End Function

    ''' <summary>
    ''' Takes the drive root of the Program Files folder and checks the x86 folder first, then the
    ''' plain one, for the fixed subfolder. Returns Nothing when neither exists, which
    ''' RutaInstalacion turns into "".
    ''' </summary>
    Private Shared Function obtenerRutaComercial() As String

        Dim root = Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))

        Dim x86 = Path.Combine(root, "Program Files (x86)")
        Dim x64 = Path.Combine(root, "Program Files")

        If Directory.Exists(Path.Combine(x86, "Compac\ComercialSP")) Then Return Path.Combine(x86, "Compac\ComercialSP")
        If Directory.Exists(Path.Combine(x64, "Compac\ComercialSP")) Then Return Path.Combine(x64, "Compac\ComercialSP")

        Return Nothing

    End Function

    ''' <summary>
    ''' AES with the UTF-8 bytes of the key string and a fixed 16-byte IV. The key text must encode
    ''' to 16, 24 or 32 bytes, or setting Key throws. The result is Base64, and the catch rethrows
    ''' the exception unchanged.
    ''' </summary>
    Public Shared Function CifrarCadena(value As String) As String
        Try
            Dim encryptionKey As String = "REEMPLAZAR_CON_CLAVE_DE_32_BYTES"
            Dim iv As Byte() = New Byte(15) {}

            Dim encrypted As Byte()
            Using aes As Aes = Aes.Create()
                aes.Key = System.Text.Encoding.UTF8.GetBytes(encryptionKey)
                aes.IV = iv

                Dim encryptor As ICryptoTransform = aes.CreateEncryptor(aes.Key, aes.IV)

                Using memoryStream As New MemoryStream()
                    Using cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
                        Using writer As New StreamWriter(cryptoStream)
                            writer.Write(value)
                        End Using

                        ' Read only after the writer is disposed: disposing it closes the
                        ' CryptoStream, which writes the final padded block into memoryStream.
                        encrypted = memoryStream.ToArray()
                    End Using
                End Using
            End Using

            Return Convert.ToBase64String(encrypted)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Undoes CifrarCadena with the same key and IV. Bad Base64 throws FormatException, and data
    ''' not produced with that key and IV usually fails with CryptographicException; both are
    ''' rethrown to the caller.
    ''' </summary>
    Public Shared Function DescifrarCadena(value As String) As String
        Try
            Dim encryptionKey As String = "REEMPLAZAR_CON_CLAVE_DE_32_BYTES"
            Dim iv As Byte() = New Byte(15) {}
            Dim encrypted As Byte() = Convert.FromBase64String(value)

            Using aes As Aes = Aes.Create()
                aes.Key = System.Text.Encoding.UTF8.GetBytes(encryptionKey)
                aes.IV = iv

                Dim decryptor As ICryptoTransform = aes.CreateDecryptor(aes.Key, aes.IV)

                Using memoryStream As New MemoryStream(encrypted)
                    Using cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
                        Using reader As New StreamReader(cryptoStream)
                            Return reader.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
