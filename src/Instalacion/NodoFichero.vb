' Base for nodes that map an application's files: each node knows its owning application, its
' parent and, when loaded from disk, its local path. The tree is written in two forms: Archivar
' copies files into a zip archive, and ElementoXML writes a manifest that the Crear functions read
' back into a tree. Both walk a directory's Ficheros in order, so children keep their order in the
' archive and the manifest. KB and RutaNodos derive size and path by walking down to children or
' up to parents.
Imports System.IO.Compression
Imports System.Xml

Namespace Instalacion
    Public MustInherit Class NodoFichero
        Inherits Nodo
        Public Sub New(aplicacion As NodoAplicacion, nodoContenedor As NodoFichero, nombre As String)
            MyBase.New()
            Me.Nombre = nombre
            Me.Aplicacion = aplicacion
            Me.NodoContenedor = nodoContenedor
        End Sub
        Public Property NodoContenedor As NodoFichero

        Public Property Aplicacion As NodoAplicacion

        Public Property RutaLocal As String

        ''' <summary>
        ''' Recursive: ruta is the parent's prefix ending in a slash, so archiving a folder bin
        ''' holding a.dll with an empty ruta creates the entries bin/ and bin/a.dll. Only file nodes
        ''' read RutaLocal and report progress, once per file, which matches what TotalArchivos
        ''' counts.
        ''' </summary>
        Public Sub Archivar(zip As ZipArchive, Optional ruta As String = "")

            Dim rutaCompleta As String = String.Format("{0}{1}", ruta, Me.Nombre)

            If TypeOf Me Is NodoDirectorio Then
                Dim directorio = DirectCast(Me, NodoDirectorio)
                zip.CreateEntry(String.Format("{0}/", rutaCompleta))
                For Each n As NodoFichero In directorio.Ficheros
                    n.Archivar(zip, String.Format("{0}/", rutaCompleta))
                Next
            End If

            If TypeOf Me Is NodoArchivo Then
                Dim entrada = zip.CreateEntry(rutaCompleta, CompressionLevel.Optimal)
                Using flujoEntrada As IO.Stream = entrada.Open()
                    Using fs As IO.FileStream = IO.File.OpenRead(Me.RutaLocal)
                        fs.CopyTo(flujoEntrada)
                        flujoEntrada.Flush()
                    End Using
                End Using
                If Me.Aplicacion.MetodoProgreso IsNot Nothing Then
                    Me.Aplicacion.MetodoProgreso.Invoke()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies the parent's list and appends this node's name, so a.dll under bin under App
        ''' yields App, bin, a.dll. Each call returns a new collection, so editing it leaves the
        ''' tree unchanged.
        ''' </summary>
        Public ReadOnly Property RutaNodos As ObjectModel.ObservableCollection(Of String)
            Get
                Dim r As ObjectModel.ObservableCollection(Of String)
                If Me.NodoContenedor IsNot Nothing Then
                    r = New ObjectModel.ObservableCollection(Of String)(Me.NodoContenedor.RutaNodos)
                Else
                    r = New ObjectModel.ObservableCollection(Of String)
                End If
                r.Add(Me.Nombre)
                Return r
            End Get
        End Property

        ''' <summary>
        ''' Directories add up their children's values. A file divides its bytes by 1024 and CInt
        ''' rounds half to even, so 1536 bytes gives 2 and 512 gives 0.
        ''' </summary>
        Public ReadOnly Property KB As Double
            Get
                Dim n As Integer = 0

                If TypeOf Me Is NodoDirectorio Then
                    Dim d As NodoDirectorio = DirectCast(Me, NodoDirectorio)
                    n = (From f As NodoFichero In d.Ficheros Select Convert.ToDouble(f.KB)).Sum
                End If

                If TypeOf Me Is NodoArchivo Then
                    Dim a As NodoArchivo = DirectCast(Me, NodoArchivo)
                    If a.Tamaño = 0 Then Return 0
                    n = CInt(a.Tamaño / 1024)
                End If

                Return n

            End Get
        End Property

        Public Function ElementoXML(xmlDocument As XmlDocument) As XmlElement
            ' NodoAplicacion is tested before NodoDirectorio so that an application node gets the
            ' Aplicacion element name, its version attributes and its Scripts element.
            Dim tipo As String = If(TypeOf Me Is NodoAplicacion, "Aplicacion", If(TypeOf Me Is NodoDirectorio, "Directorio", "Archivo"))
            Dim elemento As XmlElement = xmlDocument.CreateElement(tipo)
            elemento.SetAttribute("Nombre", Me.Nombre)

            If TypeOf Me Is NodoAplicacion Then
                Dim app As NodoAplicacion = DirectCast(Me, NodoAplicacion)
                elemento.SetAttribute("Clave", app.Clave)
                ' Values are written through implicit conversion to text and read back by implicit
                ' conversion in CrearAplicacionXML and CrearArchivoXML, so attribute names on both
                ' sides must stay in step.
                elemento.SetAttribute("Major", app.Major)
                elemento.SetAttribute("Minor", app.Minor)
                elemento.SetAttribute("Patch", app.Patch)
                elemento.SetAttribute("Build", app.Build)
                elemento.SetAttribute("Obligada", app.Obligada)
                elemento.AppendChild(NodoScript.XMLScripts(app, xmlDocument))
            End If

            If TypeOf Me Is NodoDirectorio Then
                For Each n As NodoFichero In DirectCast(Me, NodoDirectorio).Ficheros
                    elemento.AppendChild(n.ElementoXML(xmlDocument))
                Next
            Else
                Dim a As NodoArchivo = DirectCast(Me, NodoArchivo)
                elemento.SetAttribute("RC", a.RegistrarCOM)
                elemento.SetAttribute("RN", a.RegistrarNET)
                elemento.SetAttribute("SE", a.SobreEscribir)
            End If

            Return elemento
        End Function

        ''' <summary>
        ''' ElementoXML writes neither RutaLocal nor Tamaño, so a tree rebuilt from the manifest has
        ''' no local paths, and Archivar needs those paths.
        ''' </summary>
        Public Shared Function CrearAplicacionXML(elementoXML As XmlElement) As NodoAplicacion
            Dim n As New NodoAplicacion(elementoXML.GetAttribute("Nombre"))
            n.Clave = elementoXML.GetAttribute("Clave")
            n.Major = elementoXML.GetAttribute("Major")
            n.Minor = elementoXML.GetAttribute("Minor")
            n.Patch = elementoXML.GetAttribute("Patch")
            n.Build = elementoXML.GetAttribute("Build")
            n.Obligada = elementoXML.GetAttribute("Obligada")

            ' GetElementsByTagName searches all descendants, so Script elements inside the Scripts
            ' child are found, while the Directorio and Archivo loops below read direct children
            ' only.
            For Each scriptX As XmlElement In elementoXML.GetElementsByTagName("Script")
                ' Script and variable types come from their Tipo attributes, as ImportarScripts
                ' reads them. A Script without its own Instruccion element fails here.
                Dim scriptNodo = New NodoScript(n, n, scriptX.GetAttribute("Nombre"), Val(scriptX.GetAttribute("Tipo")), scriptX.SelectSingleNode("Instruccion").InnerText)
                For Each variableX As XmlElement In scriptX.GetElementsByTagName("Variable")
                    scriptNodo.Variables.Add(New NodoScriptVariable(scriptNodo, Val(variableX.GetAttribute("Tipo")), variableX.GetAttribute("Nombre"), variableX.GetElementsByTagName("Instruccion")(0).InnerText))
                Next
                n.DirectorioScripts.Ficheros.Add(scriptNodo)
            Next
            ' Directories are added before files, the same order CargarDirectorio produces.
            For Each directorioX As XmlElement In elementoXML.SelectNodes("Directorio")
                Dim directorio As NodoDirectorio = CrearDirectorioXML(n, n, directorioX)
                n.Ficheros.Add(directorio)
            Next
            For Each archivoXML As XmlElement In elementoXML.SelectNodes("Archivo")
                Dim archivo As NodoArchivo = CrearArchivoXML(n, n, archivoXML)
                n.Ficheros.Add(archivo)
            Next
            Return n
        End Function

        ''' <summary>
        ''' Recursive: the application reference is passed down unchanged while contenedor becomes
        ''' the node just built, so each child points to its real parent.
        ''' </summary>
        Public Shared Function CrearDirectorioXML(aplicacion As NodoAplicacion, contenedor As Nodo, elementoXML As XmlElement) As NodoDirectorio
            Dim n As New NodoDirectorio(aplicacion, contenedor, elementoXML.GetAttribute("Nombre"))

            For Each directorioX As XmlElement In elementoXML.SelectNodes("Directorio")
                Dim directorio As NodoDirectorio = CrearDirectorioXML(aplicacion, n, directorioX)
                n.Ficheros.Add(directorio)
            Next

            For Each archivoXML As XmlElement In elementoXML.SelectNodes("Archivo")
                Dim archivo As NodoArchivo = CrearArchivoXML(aplicacion, n, archivoXML)
                n.Ficheros.Add(archivo)
            Next

            Return n
        End Function

        Public Shared Function CrearArchivoXML(aplicacion As NodoAplicacion, contenedor As Nodo, elementoXML As XmlElement) As NodoArchivo
            Dim n As New NodoArchivo(aplicacion, contenedor, elementoXML.GetAttribute("Nombre"))
            n.RegistrarCOM = elementoXML.GetAttribute("RC")
            n.RegistrarNET = elementoXML.GetAttribute("RN")
            n.SobreEscribir = elementoXML.GetAttribute("SE")
            Return n
        End Function


    End Class
End Namespace
