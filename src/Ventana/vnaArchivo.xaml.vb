' Builds an installer package from a list of application folders, a shared set of dependency files
' and per-application scripts. The application shown for editing is held in the window's
' DataContext, so the Aplicacion property and the bindings rooted there always refer to the same
' item. The buttons below edit those collections. Generating writes one zip file on a worker
' thread: first the dependencies, then each application, and last a config.xrt document that
' describes them all. A progress bar is raised through the Dispatcher while this runs.
Imports System.Windows
Imports System.Windows.Controls
Imports GalviLin.Instalacion
Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports GalviLin.CapaDatos

Namespace Ventana
Public Class vnaArchivo
    Inherits Base
#Region "Propiedades"
    ''' <summary>
    ''' Every application in this list is packaged when generating, not only the one currently
    ''' shown; its TotalArchivos values also size the progress bar.
    ''' </summary>
    Property Aplicaciones As New ObjectModel.ObservableCollection(Of NodoAplicacion)
    Property Aplicacion As NodoAplicacion
        Get
            ' The getter and setter both go through DataContext, so assigning Aplicacion rebinds
            ' the whole window to that application.
            Return Me.DataContext
        End Get
        Set(value As NodoAplicacion)
            Me.DataContext = value
            _NCP("Aplicacion")
        End Set
    End Property

    Private _AplicacionDependencias As NodoAplicacion
    ''' <summary>
    ''' La aplicación donde se pondrán todas las dependencias que se hayan añadido entre todos los módulos
    ''' </summary>
    Public Property AplicacionDependencias As NodoAplicacion
        Get
            ' The getter creates the dependency holder on first read and reuses it afterwards, so
            ' the add and remove buttons and the generator all share one instance unless the
            ' setter replaces it.
            If _AplicacionDependencias IsNot Nothing Then Return _AplicacionDependencias
            _AplicacionDependencias = New NodoAplicacion("Dependencias")
            ' Obligada is set only here, on the holder this getter creates; an instance assigned
            ' through the setter keeps whatever value it already had.
            _AplicacionDependencias.Obligada = True
            Return _AplicacionDependencias
        End Get
        Set(value As NodoAplicacion)
            _AplicacionDependencias = value
        End Set
    End Property

    ''' <summary>
    ''' Se recupera la colección de bases de datos access desde el servidor access predeterminado.
    ''' </summary>
    Public ReadOnly Property BasesAccess As ObjectModel.ObservableCollection(Of BaseDatos)
        Get
            ' Only the first MSAccess server is used. If there is none the property returns
            ' Nothing, unlike BasesSql, which returns an empty collection.
            Dim servidorAccess = CapaDatos.Servidor.ServidoresBD.Where(Function(s) s.Tipo = CapaDatos.Servidor.TipoServidor.MSAccess).FirstOrDefault
            If servidorAccess Is Nothing Then Return Nothing
            ' A new collection is built on each read, so later changes to the servers only show
            ' after the property is read again; mniAdministrarBDs_Click causes that.
            Return New ObjectModel.ObservableCollection(Of BaseDatos)(servidorAccess.BasesDatos)
        End Get
    End Property

    ''' <summary>
    ''' Se genera a partir de las bases de datos SQL.
    ''' </summary>
    Public ReadOnly Property BasesSql As ObjectModel.ObservableCollection(Of BaseDatos)
        Get
            Dim lista As New List(Of BaseDatos)
            ' Every server except MSAccess contributes all of its databases. With two SQL servers
            ' holding 2 and 3 databases and one Access server, the result has 5 items.
            For Each servidorBD In CapaDatos.Servidor.ServidoresBD
                If servidorBD.Tipo = CapaDatos.Servidor.TipoServidor.MSAccess Then Continue For
                lista.AddRange(servidorBD.BasesDatos)
            Next
            Return New ObjectModel.ObservableCollection(Of BaseDatos)(lista)
        End Get
    End Property

    ''' <summary>
    ''' Indica si existe un nodo de tipo archivo para poder permitir actualizar su versiçon.
    ''' </summary>
    Public ReadOnly Property OpcionesArchivo As Boolean
        Get
            ' The tree may not exist yet when a binding first reads this property, so False is
            ' returned until it does.
            If tvArchivos Is Nothing Then Return False
            Return TypeOf tvArchivos.SelectedItem Is NodoArchivo
        End Get
    End Property
#End Region

#Region "Diseñador"
    Private Sub tvArchivos_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        _NCP("OpcionesArchivo")
    End Sub

    ''' <summary>
    ''' Se deben de registrar las dependencias para hacerlo centralizados en  una sola carpeta
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnAgregarDependencia_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim ofd As New Forms.OpenFileDialog
            ofd.Multiselect = True
            If ofd.ShowDialog() <> Forms.DialogResult.OK Then Exit Sub
            For Each archivo In ofd.FileNames
                Dim nombre = Path.GetFileName(archivo)
                ' Duplicates are matched on the full path, ignoring case. If C:\Lib\A.dll is
                ' already listed, picking c:\lib\a.DLL is skipped, while another A.dll from a
                ' different folder is still added.
                If AplicacionDependencias.Ficheros.Select(Function(fro) UCase(fro.RutaLocal)).Contains(UCase(archivo)) Then Continue For
                ' The holder is passed as both constructor arguments, and the file name becomes
                ' the node's name.
                Dim dependencia As New NodoDependencia(AplicacionDependencias, AplicacionDependencias, nombre)
                dependencia.RutaLocal = archivo
                ' Every dependency added here starts with RegistrarNET on and SobreEscribir off.
                ' These defaults are set only on this path.
                dependencia.RegistrarNET = True
                dependencia.SobreEscribir = False
                AplicacionDependencias.Ficheros.Add(dependencia)
            Next
        Catch ex As Exception
            MsgBox(String.Format("btnAgregarDependencia_Click: {0}", ex.Message))
        End Try

    End Sub

    Private Sub btnDependenciaExcluir_Click(sender As Object, e As RoutedEventArgs)
        ' sender is late-bound, and its DataContext is the list row's dependency, which is the
        ' item removed.
        AplicacionDependencias.Ficheros.Remove(sender.DataContext)
    End Sub

    Private Sub btnScriptsAgregar_Click(sender As Object, e As RoutedEventArgs)
        Dim b As Button = sender
        ' A left click does not open a context menu by itself, so the menu is opened here. Its
        ' items lead to MenuItemNuevoScript_Click.
        b.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnScriptEditar_Click(sender As Object, e As RoutedEventArgs)
        Dim vna As New vnaEditarScript
        vna.Script = sender.DataContext
        vna.ShowDialog()
    End Sub

    Private Sub btnScriptExcluir_Click(sender As Object, e As RoutedEventArgs)
        Aplicacion.DirectorioScripts.Ficheros.Remove(sender.DataContext)
    End Sub

    Private Sub btnScriptsExportar_Click(sender As Object, e As RoutedEventArgs)
        'Exportar todos los scripts disponibles
        If Aplicacion Is Nothing Then Exit Sub
        If Aplicacion.DirectorioScripts Is Nothing Then Exit Sub
        ' Exporting stops silently when there is no application, no scripts folder or no scripts,
        ' so no empty file is written.
        If Aplicacion.DirectorioScripts.Ficheros.Count < 1 Then Exit Sub
        Dim xmlDocument As New XmlDocument
        xmlDocument.AppendChild(NodoScript.XMLScripts(Aplicacion, xmlDocument))
        Dim sfd As New Forms.SaveFileDialog
        If sfd.ShowDialog() = Forms.DialogResult.OK Then
            xmlDocument.Save(sfd.FileName)
            MsgBox("Se exportaron los scripts!")
        End If
    End Sub

    Private Sub btnScriptsImportar_Click(sender As Object, e As RoutedEventArgs)
        'Leer el XML
        Dim ofd As New Forms.OpenFileDialog
        If ofd.ShowDialog() = Forms.DialogResult.OK Then
            Dim xmlDocument As New XmlDocument
            xmlDocument.Load(ofd.FileName)
            ' Unlike export, import does not check that an application is selected before passing
            ' Aplicacion.
            NodoScript.ImportarScripts(Aplicacion, xmlDocument)
        End If
    End Sub

    Private Sub btnGenerar_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New Forms.SaveFileDialog
        sfd.FileName = "Instalador.zrt"
        sfd.InitialDirectory = Directory.GetCurrentDirectory()
        If sfd.ShowDialog() <> Forms.DialogResult.OK Then Exit Sub

        brdCarga.Visibility = Visibility.Visible
        ' The bar's maximum is the total file count of every application plus the dependencies.
        ' Two apps with 10 and 5 files and 3 dependencies give 18.
        pbCarga.Maximum = Aplicaciones.Select(Function(a) a.TotalArchivos).Sum
        pbCarga.Maximum += AplicacionDependencias.TotalArchivos
        pbCarga.Value = 0

        ' The target path is passed to the thread as its parameter, so the worker never reads the
        ' dialog. It must not touch WPF controls directly, which is why every UI update goes
        ' through Dispatcher.Invoke.
        Dim hilo As New System.Threading.Thread(Sub(archivo)
                                                    Try
                                                    Using outFile As New FileStream(CStr(archivo), FileMode.Create)
                                                        Using zip As New ZipArchive(outFile, ZipArchiveMode.Create)

                                                            'Fabricar el archivo XML principal a todas las aplicaciones
                                                            Dim config As New XmlDocument
                                                            Dim Instalador As XmlElement = config.CreateElement("Instalador")
                                                            config.AppendChild(Instalador)

                                                            'Añadir las dependencias al instalador
                                                            Instalador.AppendChild(AplicacionDependencias.ElementoXML(config))
                                                            ' The callback adds one step to the bar on the UI
                                                            ' thread. It has to be assigned before Archivar is
                                                            ' called.
                                                            AplicacionDependencias.MetodoProgreso = Sub()
                                                                                                        Me.Dispatcher.Invoke(Sub()
                                                                                                                                 pbCarga.Value = pbCarga.Value + 1
                                                                                                                             End Sub)
                                                                                                    End Sub
                                                            AplicacionDependencias.Archivar(zip, "")

                                                            For Each app In Aplicaciones
                                                                app.MetodoProgreso = Sub()
                                                                                         Me.Dispatcher.Invoke(Sub()
                                                                                                                  pbCarga.Value = pbCarga.Value + 1
                                                                                                              End Sub)
                                                                                     End Sub
                                                                ' Each application's element is appended to the same
                                                                ' Instalador root in list order, next to the
                                                                ' dependencies element.
                                                                Dim elementoAplicacion = app.ElementoXML(config)
                                                                Instalador.AppendChild(elementoAplicacion)
                                                                'Archivar en carpeta local
                                                                app.Archivar(zip, "")
                                                            Next


                                                            ' config.xrt is written after all files are
                                                            ' archived, so it describes every application. A zip
                                                            ' in Create mode allows one open entry at a time,
                                                            ' which is why this stream is closed before the
                                                            ' archive is disposed.
                                                            Dim configArchivo As ZipArchiveEntry = zip.CreateEntry("config.xrt")
                                                            Dim configStream = configArchivo.Open
                                                            config.Save(configStream)
                                                            configStream.Flush()
                                                            configStream.Close()
                                                        End Using
                                                    End Using
                                                    ' This runs only after both Using blocks end, so by
                                                    ' then the archive's closing records have been
                                                    ' written to the file.
                                                    Me.Dispatcher.Invoke(Sub()
                                                                             brdCarga.Visibility = Visibility.Visible
                                                                             Me.Close()
                                                                         End Sub)
                                                    Catch ex As Exception
                                                        ' A failure while packaging clears the overlay and is
                                                        ' reported, instead of ending the whole program.
                                                        Me.Dispatcher.Invoke(Sub()
                                                                                 brdCarga.Visibility = Visibility.Collapsed
                                                                                 MsgBox(String.Format("Generar: {0}", ex.Message))
                                                                             End Sub)
                                                    End Try
                                                End Sub)
        hilo.Start(sfd.FileName)
    End Sub

    Private Sub btnSalir_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub MenuItemNuevoScript_Click(sender As Object, e As RoutedEventArgs)
        ' Tag on the clicked menu item is converted with CInt and passed as a constructor
        ' argument. The script starts named "Nuevo" with empty text.
        Dim nodo As New NodoScript(Aplicacion, Aplicacion, "Nuevo", CInt(sender.Tag), "")
        ' The script is added before the editor opens, so it stays in the list even if the editor
        ' is closed without changes.
        Aplicacion.DirectorioScripts.Ficheros.Add(nodo)
        '--Editar el script
        Dim vna As New vnaEditarScript
        vna.Script = nodo
        vna.ShowDialog()
    End Sub

    Private Sub mniAdministrarBDs_Click(sender As Object, e As RoutedEventArgs)
        Dim vna As New vnaBasesDatos
        vna.ShowDialog()
        ' After the database dialog closes, both database lists are signalled so their getters run
        ' again and rebuild from the servers.
        _NCP("BasesAccess")
        _NCP("BasesSql")
    End Sub

    Private Sub btnAplicacionAgregar_Click(sender As Object, e As RoutedEventArgs)
        '
        '   Añadir a la colección
        '   Seleccionar
        '
        Dim fbd As New Forms.FolderBrowserDialog
        If fbd.ShowDialog() = Forms.DialogResult.OK Then
            ' A trailing separator is appended. DirectoryInfo.Name still returns the last folder
            ' name, so C:\Apps\Ventas\ gives an application named Ventas.
            Dim ruta As String = $"{fbd.SelectedPath}\"
            Dim info As New DirectoryInfo(ruta)
            Dim app As New NodoAplicacion(info.Name)
            app.CargarDirectorio(ruta)
            Aplicaciones.Add(app)
            ' Selecting the new application in the list happens after it has been loaded and
            ' added.
            lbAplicaciones.SelectedItem = app
            _NCP("Aplicacion")
        End If
    End Sub

    Private Sub btnAplicacionEliminar_Click(sender As Object, e As RoutedEventArgs)
        Aplicaciones.Remove(Me.Aplicacion)
        ' When other applications remain, the first one is selected. When the list becomes empty,
        ' nothing is selected here.
        If Aplicaciones.Count > 0 Then lbAplicaciones.SelectedItem = Aplicaciones(0)
        _NCP("Aplicacion")
    End Sub

#End Region
End Class
End Namespace
