Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports GalviLin.Instalacion
Imports Xunit

Public Class GeneradorTests
    ''' <summary>
    ''' Packs a folder the way vnaArchivo.btnGenerar does and returns the zip path and config.xrt.
    ''' </summary>
    Friend Shared Function Generar(carpeta As String, ByRef app As NodoAplicacion) As String
        ' The application is named after the folder's last segment, which is "App" for folders
        ' from CrearCarpeta; CargarDirectorio is given the path with a trailing backslash.
        app = New NodoAplicacion(New DirectoryInfo(carpeta).Name)
        app.CargarDirectorio(carpeta & "\")
        Dim archivo = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".zrt")
        Using outFile As New FileStream(archivo, FileMode.Create)
            ' The nested Using blocks dispose the ZipArchive before the FileStream, so the archive
            ' is finished before the file closes and ZipFile.OpenRead can read it.
            Using zip As New ZipArchive(outFile, ZipArchiveMode.Create)
                Dim config As New XmlDocument
                Dim instalador As XmlElement = config.CreateElement("Instalador")
                config.AppendChild(instalador)
                ' The Aplicacion element goes under the Instalador root, and Archivar adds the
                ' file entries with an empty prefix, so entry names start at "App/".
                instalador.AppendChild(app.ElementoXML(config))
                app.Archivar(zip, "")
                ' config.xrt is written last, after the application's own entries.
                Using configStream = zip.CreateEntry("config.xrt").Open()
                    config.Save(configStream)
                End Using
            End Using
        End Using
        Return archivo
    End Function

    Friend Shared Function CrearCarpeta(ParamArray subcarpetas() As String) As String
        ' The GUID folder keeps runs apart, while the last segment stays "App", so the generated
        ' names are predictable.
        Dim raiz = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "App")
        Dim actual = raiz
        ' Each name nests inside the previous one, so ("bin", "x86") gives App\bin\x86; each
        ' folder gets a dll named after it whose last byte is the name length, so bin.dll is
        ' {1,2,3,3}.
        For Each nombre In subcarpetas
            actual = Path.Combine(actual, nombre)
            Directory.CreateDirectory(actual)
            File.WriteAllBytes(Path.Combine(actual, nombre & ".dll"), New Byte() {1, 2, 3, CByte(nombre.Length)})
        Next
        File.WriteAllText(Path.Combine(raiz, "leeme.txt"), "hola")
        Return raiz
    End Function

    <Fact>
    Public Sub Generar_empaqueta_carpetas_archivos_y_config()
        Dim app As NodoAplicacion = Nothing
        Dim archivo = Generar(CrearCarpeta("bin"), app)

        ' Two files, bin.dll and leeme.txt; the asserted count leaves the bin folder out.
        Assert.Equal(2, app.TotalArchivos)
        Using zip = ZipFile.OpenRead(archivo)
            Dim nombres = zip.Entries.Select(Function(e) e.FullName).ToList()
            ' Folders appear as their own entries, ending in "/" and using forward slashes.
            Assert.Contains("App/", nombres)
            Assert.Contains("App/bin/", nombres)
            Using lector As New MemoryStream
                zip.GetEntry("App/bin/bin.dll").Open().CopyTo(lector)
                Assert.Equal(New Byte() {1, 2, 3, 3}, lector.ToArray())
            End Using
            Assert.Equal("hola", New StreamReader(zip.GetEntry("App/leeme.txt").Open()).ReadToEnd())

            Dim config As New XmlDocument
            config.Load(zip.GetEntry("config.xrt").Open())
            Dim aplicacion = DirectCast(config.DocumentElement.FirstChild, XmlElement)
            Assert.Equal("Aplicacion", aplicacion.Name)
            Assert.Equal("App", aplicacion.GetAttribute("Nombre"))
            Dim bin = aplicacion.SelectSingleNode("Directorio[@Nombre='bin']")
            Assert.NotNull(bin.SelectSingleNode("Archivo[@Nombre='bin.dll']"))
            Assert.NotNull(aplicacion.SelectSingleNode("Archivo[@Nombre='leeme.txt']"))
        End Using
    End Sub

    <Fact>
    Public Sub Leer_paquete_con_carpetas_anidadas_da_cada_archivo_una_vez_con_su_ruta_del_zip()
        Dim app As NodoAplicacion = Nothing
        Dim archivo = Generar(CrearCarpeta("bin", "x86"), app)

        Using zip = ZipFile.OpenRead(archivo)
            Dim config As New XmlDocument
            config.Load(zip.GetEntry("config.xrt").Open())
            ' Selects the first Directorio under Aplicacion, which is bin, so leeme.txt at the
            ' root is outside the walk.
            Dim directorioX = DirectCast(config.SelectSingleNode("/Instalador/Aplicacion/Directorio"), XmlElement)
            Dim directorio = NodoFichero.CrearDirectorioXML(app, app, directorioX)

            Dim rutas As New List(Of String)
            ' The lambda calls itself through the recorrer variable, going into every subdirectory
            ' and recording each file's RutaNodos joined with "/".
            Dim recorrer As Action(Of NodoDirectorio) = Sub(d)
                                                          For Each f In d.Ficheros
                                                              If TypeOf f Is NodoDirectorio Then recorrer(f) Else rutas.Add(String.Join("/", f.RutaNodos))
                                                          Next
                                                      End Sub
            recorrer(directorio)

            ' The expected order, with the x86 file before bin.dll, follows the order of bin's
            ' Ficheros; each path appears once.
            Assert.Equal({"App/bin/x86/x86.dll", "App/bin/bin.dll"}, rutas)
            ' Every rebuilt path must name a real zip entry, so RutaNodos has to match the names
            ' Archivar wrote.
            Assert.All(rutas, Sub(r) Assert.NotNull(zip.GetEntry(r)))
        End Using
    End Sub
End Class
