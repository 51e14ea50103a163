' Runs the installation of the chosen applications from a zip package and shows its progress on
' this page. Instalar settles the install folder through the registry. It then hands a
' per-application loop to _ASC that extracts each application's files, registers the marked
' assemblies and runs its database scripts. That order matters because registration reads lists
' that extraction fills. A 10 ms timer keeps passing progress property names for aplicacionActual,
' the field shared by the loop, the tick handler and expandirFichero. Errors are kept per
' application and the loop moves on; at the end the script console text is saved as a log and
' InstalacionTerminada is raised.
Imports System.Collections.ObjectModel
Imports System.IO.Compression
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports GalviLin.CapaDatos
Imports GalviLin.Instalacion

Namespace Pagina
    Public Class pgeInstalacion
        Inherits Base

#Region "Propiedades"
        Public Event InstalacionTerminada As EventHandler

        ''' <summary>
        ''' The result depends on _Instalando. Before Instalar it lists the applications that are
        ''' not Obligada. Afterwards it lists those whose Instalacion.Instalar is set and calls
        ''' PrepararInstalacion on each, and it does so again on every read of the getter, including
        ''' the read that starts the installation loop.
        ''' </summary>
        Public ReadOnly Property Aplicaciones As ObservableCollection(Of NodoAplicacion)
            Get
                If Me._Instalando = True Then
                    Dim lista As New ObservableCollection(Of Instalacion.NodoAplicacion)( _
                        (From app In Application.Aplicaciones
                         Where app.Instalacion.Instalar).ToList())

                    'Preparar la instalación de cada aplicación
                    For Each aplicacion In lista
                        aplicacion.Instalacion.PrepararInstalacion()
                    Next

                    Return lista
                Else
                    Return New ObservableCollection(Of Instalacion.NodoAplicacion)( _
                        (From app In Application.Aplicaciones
                         Where app.Obligada = False).ToList())
                End If
            End Get
        End Property

        ''' <summary>
        ''' Ticks every 10 ms once Instalar enables it; the loop disables it after the last
        ''' application, before the log is written.
        ''' </summary>
        Private WithEvents Timer As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Application being processed, set by the loop before its files are expanded; Timer_Tick
        ''' and expandirFichero read it.
        ''' </summary>
        Private aplicacionActual As Instalacion.NodoAplicacion
        ''' <summary>
        ''' Switches Aplicaciones from the selectable list to the install list; only Instalar sets
        ''' it, and nothing here sets it back.
        ''' </summary>
        Private _Instalando As Boolean = False
#End Region

#Region "Métodos"
        ''' <summary>
        ''' The user's choices must already be in each Instalacion.Instalar, because the loop reads
        ''' Aplicaciones only after _Instalando is set.
        ''' </summary>
        Public Sub Instalar()
            Me._Instalando = True
            Me._NCP("Aplicaciones")

            ' The timer starts before aplicacionActual is assigned, which is why Timer_Tick checks
            ' it for Nothing.
            Me.Timer.Interval = 10
            Me.Timer.Enabled = True

            'Registro
            Dim registro As Microsoft.Win32.RegistryKey = Application.RegistroHCAI
            ' If the registry already holds a folder, it replaces Application.RutaInstalacion. If
            ' not, or it holds an empty one, the current folder is written with a Dependencias
            ' subfolder; for example, "C:\App" gives "C:\App\Dependencias".
            Dim ruta As Object = registro.GetValue("directorio_instalacion")
            If (String.IsNullOrEmpty(ruta)) Then
                Dim rutaInstalacion As String = If(Not String.IsNullOrEmpty(Application.RutaInstalacion), Application.RutaInstalacion, "")
                Dim RutaDependencias As String = If(String.IsNullOrEmpty(rutaInstalacion), "", IO.Path.Combine(rutaInstalacion, "Dependencias"))

                registro.SetValue(
                    "directorio_instalacion",
                    rutaInstalacion)
                registro.SetValue(
                    "directorio_dependencias",
                    RutaDependencias)
            Else
                Application.RutaInstalacion = CStr(ruta)
            End If

            ' When both sources are empty, the registry has already received empty strings, which
            ' the next run treats as unset, and End stops the whole process.
            If (String.IsNullOrEmpty(Application.RutaInstalacion)) Then
                MsgBox("No se ha configurado la ruta de instalación")
                End
            End If

            ' Everything inside this ThreadStart delegate is passed to _ASC; UI-bound changes are
            ' wrapped in _SYC, while counters such as BProgreso are written directly and picked up
            ' by the timer.
            Me._ASC(New ThreadStart(Sub()
                                        For Each aplicacion In Me.Aplicaciones
                                            ' Any exception for one application, such as a missing
                                            ' zip entry, ends that application's remaining steps,
                                            ' goes into its Errores as a message, and the loop
                                            ' continues with the next application.
                                            Try
                                                Me.aplicacionActual = aplicacion

                                                'Obtener el zip de la memoria
                                                Dim archivoZip As ZipArchive = Application.Zip

                                                'Si no se ha descargado el zip se descarga de Internet
                                                If (archivoZip Is Nothing) Then
                                                    ' When Application.Zip holds no package, each
                                                    ' application downloads its own, so a shared zip is
                                                    ' reused only when it was loaded beforehand.
                                                    archivoZip = aplicacion.Instalacion.DescargarZip()
                                                End If


                                                'Bases de datos
                                                If (aplicacion.DirectorioScripts.Ficheros.Count > 0) Then
                                                    ' Rebuilt only when the scripts folder has files:
                                                    ' one entry per BaseDatos with Usar set, each from
                                                    ' its Instalacion(); otherwise InstalacionesBD keeps
                                                    ' the value it already had.
                                                    aplicacion.Instalacion.InstalacionesBD = New ObservableCollection(Of CapaDatos.BaseDatosInstalacion)( _
                                                        (From bd In CapaDatos.BaseDatos.BasesDatos
                                                         Where bd.Usar
                                                         Select bd.Instalacion()).ToList())
                                                End If


                                                Me._SYC(Sub()
                                                            Me.aplicacionActual.Instalacion._NCP("InstalacionesBD")
                                                        End Sub)

                                                'Visualizar la aplicación
                                                Me._SYC(Sub() lstAplicaciones.ScrollIntoView(aplicacion))


                                                'Contar el número de bytes que tiene la instalación
                                                aplicacion.Instalacion.BTamaño = archivoZip.Entries _
                                                    .Where(Function(e) e.FullName.StartsWith(String.Format("{0}/", aplicacion.Nombre))) _
                                                    .Select(Function(e) e.Length) _
                                                    .Sum

                                                'Recorrer los archivos de la aplicación
                                                aplicacion.Instalacion.BProgreso = 0
                                                ' BTamaño, set just above, sums the uncompressed
                                                ' lengths of entries under "Nombre/". For Nombre
                                                ' "Core" with "Core/a.dll" at 100 bytes and
                                                ' "Core/x/b.txt" at 50, it is 150; "Core2/c.dll" is
                                                ' excluded by the slash. expandirFichero adds one to
                                                ' BProgreso per byte, whether it writes or skips a
                                                ' file, so here BProgreso ends at 150.
                                                For Each fichero In aplicacion.Ficheros
                                                    Me.expandirFichero(fichero, archivoZip)
                                                Next

                                                'Registrar los archivos
                                                Me.registrarArchivos(aplicacion)

                                                'Ejecutar los scripts
                                                Me.ejecutarScripts(aplicacion)

                                                ' Passed once more after the work so the final
                                                ' BProgreso and percentage show even if no tick
                                                ' fires after the last byte.
                                                Me._SYC(Sub()
                                                            Me.aplicacionActual.Instalacion._NCP("BProgreso")
                                                        End Sub)
                                                Me._SYC(Sub()
                                                            Me.aplicacionActual.Instalacion._NCP("PorcentajeProgreso")
                                                        End Sub)

                                                'Pequeña pausa entre instalaciones
                                                Thread.Sleep(500)

                                            Catch ex As Exception
                                                'Mensaje de error
                                                Me._SYC(Sub() aplicacion.Errores.Add(ex.Message))
                                            End Try
                                        Next

                                        'Parar el Timers
                                        Me._SYC(Sub() Timer.Enabled = False)

                                        'Generar carpeta _log_instalacion
                                        Dim ruta_carpeta As String = IO.Path.Combine(Application.RutaInstalacion, "_log_instalacion")
                                        ' The name carries the time only to the minute, so two
                                        ' runs finishing in the same minute write to the same file
                                        ' and WriteAllText replaces the earlier log.
                                        Dim ruta_archivo As String = IO.Path.Combine(ruta_carpeta, String.Format("log_{0}.txt", Format(Now, "dd-MM-yyy_HH-mm")))

                                        If (IO.Directory.Exists(ruta_carpeta) = False) Then
                                            IO.Directory.CreateDirectory(ruta_carpeta)
                                        End If

                                        ' The log is the console text gathered by
                                        ' NodoScript.Consola across all script runs, written after
                                        ' the timer stops and before InstalacionTerminada is
                                        ' raised.
                                        IO.File.WriteAllText(ruta_archivo, NodoScript.Consola.Salida)

                                        'Instalación terminada
                                        Me._SYC(Sub()
                                                    RaiseEvent InstalacionTerminada(Me, New EventArgs)
                                                End Sub)
                                    End Sub))
        End Sub

        ''' <summary>
        ''' Each tick passes the three progress names for the current application so bound views
        ''' re-read the counters the loop writes.
        ''' </summary>
        Private Sub Timer_Tick() Handles Timer.Tick
            Me._SYC(Sub()
                        If (Me.aplicacionActual Is Nothing = False) Then
                            Me.aplicacionActual.Instalacion._NCP("BTamaño")
                        End If
                    End Sub)

            Me._SYC(Sub()
                        If (Me.aplicacionActual Is Nothing = False) Then
                            Me.aplicacionActual.Instalacion._NCP("BProgreso")
                        End If
                    End Sub)

            Me._SYC(Sub()
                        If (Me.aplicacionActual Is Nothing = False) Then
                            Me.aplicacionActual.Instalacion._NCP("PorcentajeProgreso")
                        End If
                    End Sub)
        End Sub

        ''' <summary>
        ''' Handles one node of an application's file tree: a NodoArchivo is extracted or only
        ''' counted, and a NodoDirectorio recurses into its children. A missing zip entry throws and
        ''' is left to the caller.
        ''' </summary>
        Private Sub expandirFichero(fichero As Instalacion.NodoFichero, archivoZip As ZipArchive)
            If (TypeOf fichero Is Instalacion.NodoArchivo) Then
                Dim archivo As Instalacion.NodoArchivo = CType(fichero, Instalacion.NodoArchivo)
                ' RutaNodos gives both the disk path and the entry name. For "Core","bin","a.dll"
                ' the file goes to RutaInstalacion\Core\bin\a.dll and is read from entry
                ' "Core/bin/a.dll".
                Dim ruta As String = IO.Path.Combine(Application.RutaInstalacion, String.Join("\", archivo.RutaNodos))
                Dim directorio As String = IO.Path.GetDirectoryName(ruta)

                'Autoregistrar en el sistema
                If (archivo.RegistrarCOM = True) Then
                    ' Marked files are queued for registrarArchivos even when the existing copy is
                    ' kept below, so they are registered again on each install.
                    Me.aplicacionActual.Instalacion.ArchivosRegistrarCOM.Add(fichero)
                End If
                If (archivo.RegistrarNET = True) Then
                    Me.aplicacionActual.Instalacion.ArchivosRegistrarNET.Add(fichero)
                End If

                ' An existing file is replaced only when SobreEscribir is set; FileMode.Create
                ' truncates it before writing.
                If (IO.File.Exists(ruta) = False OrElse archivo.SobreEscribir) Then
                    Dim entrada As ZipArchiveEntry = archivoZip.GetEntry(String.Join("/", archivo.RutaNodos))
                    If entrada Is Nothing Then Throw New IO.FileNotFoundException(String.Format("{0} no está en el paquete", String.Join("/", archivo.RutaNodos)))

                    'Extraer archivo
                    Using archivoZipStream As IO.Stream = entrada.Open()

                        If (IO.Directory.Exists(directorio) = False) Then
                            IO.Directory.CreateDirectory(directorio)
                        End If

                        Using archivoFinalStream As New IO.FileStream(ruta, IO.FileMode.Create)
                            ' Copied one byte at a time so BProgreso advances in the same unit as
                            ' BTamaño, the uncompressed entry length.
                            Dim valor As Integer = archivoZipStream.ReadByte()
                            While valor <> -1
                                archivoFinalStream.WriteByte(CType(valor, Byte))
                                valor = archivoZipStream.ReadByte()

                                Me.aplicacionActual.Instalacion.BProgreso += 1
                            End While

                            archivoZipStream.Flush()
                            archivoZipStream.Close()
                        End Using
                    End Using
                Else
                    'Contabilizar los Bytes en el progreso
                    Dim entrada As ZipArchiveEntry = archivoZip.GetEntry(String.Join("/", archivo.RutaNodos))
                    If entrada Is Nothing Then Throw New IO.FileNotFoundException(String.Format("{0} no está en el paquete", String.Join("/", archivo.RutaNodos)))
                    ' A kept file still adds its entry length, one step at a time, so the progress
                    ' total reaches BTamaño whether or not files are written.
                    Dim longitud As Long = entrada.Length

                    For i As Long = 1 To longitud
                        Me.aplicacionActual.Instalacion.BProgreso += 1
                    Next
                End If
            End If

            If (TypeOf fichero Is Instalacion.NodoDirectorio) Then
                Dim directorio As Instalacion.NodoDirectorio = CType(fichero, Instalacion.NodoDirectorio)

                For Each f In directorio.Ficheros
                    Me.expandirFichero(f, archivoZip)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Runs after all files are on disk and reads the two lists expandirFichero filled. Each
        ''' file has its own Try, so one failed registration goes into Errores with the file's name
        ''' and the rest still go ahead.
        ''' </summary>
        Private Sub registrarArchivos(aplicacion As Instalacion.NodoAplicacion)
            'Autoregistrar el COM en el sistema
            For Each archivo As Instalacion.NodoArchivo In aplicacion.Instalacion.ArchivosRegistrarCOM
                Dim ruta As String = IO.Path.Combine(Application.RutaInstalacion, String.Join("\", archivo.RutaNodos))
                Dim directorio As String = IO.Path.GetDirectoryName(ruta)
                Dim nombre As String = IO.Path.GetFileNameWithoutExtension(ruta)

                Try
                    Dim registrador As New System.EnterpriseServices.RegistrationHelper()
                    Dim config As New System.EnterpriseServices.RegistrationConfig()
                    ' The COM+ application is named after the file without its extension, "a" for
                    ' a.dll, and FindOrCreateTargetApplication reuses an application of that name
                    ' or creates it.
                    config.Application = nombre
                    config.AssemblyFile = ruta
                    config.InstallationFlags = System.EnterpriseServices.InstallationFlags.FindOrCreateTargetApplication
                    registrador.InstallAssemblyFromConfig(config)
                Catch ex As Exception
                    Me._SYC(Sub() aplicacion.Errores.Add([String].Format("{0}: {1}", nombre, ex.Message)))
                End Try
            Next

            'Autoregistrar el .NET en el sistema
            For Each archivo As Instalacion.NodoArchivo In aplicacion.Instalacion.ArchivosRegistrarNET
                Try
                    Dim ruta As String = IO.Path.Combine(Application.RutaInstalacion, String.Join("\", archivo.RutaNodos))
                    Dim registrador As New System.EnterpriseServices.Internal.Publish
                    ' Installs the assembly at its installed path into the global assembly cache.
                    registrador.GacInstall(ruta)
                Catch ex As Exception
                    Me._SYC(Sub() aplicacion.Errores.Add([String].Format("{0}: {1}", archivo.Nombre, ex.Message)))
                End Try
            Next
        End Sub

        ''' <summary>
        ''' For each target database, every file in DirectorioScripts runs in order. Its progress
        ''' and outcome go only to NodoScript.Consola, not to the application's Errores. The state
        ''' becomes Instalando before the scripts and Terminado after them, whether or not any
        ''' script failed.
        ''' </summary>
        Private Sub ejecutarScripts(aplicacion As NodoAplicacion)
            'Ejecutar los scripts
            For Each instalacionBD In aplicacion.Instalacion.InstalacionesBD
                'Estado
                Me._SYC(Sub()
                            instalacionBD.Estado = BaseDatosInstalacion.BaseDatosInstalacionEstado.Instalando
                        End Sub)

                instalacionBD.Estado = BaseDatosInstalacion.BaseDatosInstalacionEstado.Instalando

                For Each fichero In aplicacion.DirectorioScripts.Ficheros
                    ' The cast and Parametros sit outside the Try, so an exception from them
                    ' leaves this method entirely and reaches the per-application catch in
                    ' Instalar.
                    Dim script As NodoScript = CType(fichero, NodoScript)
                    ' Default shown in the "Termina En" line when Ejecutar throws before it
                    ' returns a time.
                    Dim tiempo As String = "000m 00s 000ms"
                    Dim instruccion As String = script.Instruccion
                    Dim parametros As Object() = script.Parametros(instalacionBD.BaseDatos, Me.Dispatcher)

                    Try
                        Me._SYC(Sub()
                                    NodoScript.Consola.Escribir(String.Format("Ejecutando: '{0}'", script.Nombre))
                                End Sub)

                        Me._SYC(Sub() NodoScript.Consola.Escribir(String.Format("Base Datos: '{0}'", instalacionBD.BaseDatos.Titulo)))
                        Me._SYC(Sub() NodoScript.Consola.Escribir(String.Format("Tipo:       '{0}'{1}", instalacionBD.BaseDatos.Tipo.ToString(), vbNewLine)))

                        'Es necesaria una peque DEMORA para evitar errores con OG
                        Thread.Sleep(500)


                        'Ejecutar
                        Dim ex As Exception = Nothing
                        ' Ejecutar returns the elapsed time and reports failure through ex.
                        ' Rethrowing sends the failure through the same Catch, which logs the
                        ' message and still prints the time.
                        tiempo = NodoScript.Ejecutar(script.Tipo, instruccion, ex, parametros)
                        If (ex Is Nothing = False) Then
                            Throw ex
                        End If

                        Me._SYC(Sub()
                                    NodoScript.Consola.Escribir(String.Format("{0}Termina En: '{1}'", vbNewLine, tiempo))
                                End Sub)
                    Catch ex As Exception
                        NodoScript.Consola.E(ex.Message, True)
                        Me._SYC(Sub()
                                    NodoScript.Consola.Escribir(String.Format("{0}Termina En: '{1}'", vbNewLine, tiempo))
                                End Sub)
                    Finally
                        ' The separator is written after every script, failed or not.
                        Me._SYC(Sub() NodoScript.Consola.Escribir("----------------------------------------"))
                    End Try
                Next

                'Estado
                Me._SYC(Sub()
                            instalacionBD.Estado = BaseDatosInstalacion.BaseDatosInstalacionEstado.Terminado
                        End Sub)
            Next
        End Sub
#End Region

        ''' <summary>
        ''' On load _Instalando is still False, so passing "Aplicaciones" shows the list of optional
        ''' applications.
        ''' </summary>
        Private Sub pge_Loaded(sender As Object, e As RoutedEventArgs)
            Me._NCP("Aplicaciones")
        End Sub
    End Class
End Namespace
