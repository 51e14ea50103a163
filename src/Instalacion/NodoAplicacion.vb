' Represents an application as the root of a node tree and fills it from an XML element. The
' constructor makes it a parentless directory node with an installation helper and a "_scripts"
' directory. CargarXml sets the key and version fields, puts Script elements into the scripts
' directory, and adds Directorio and Archivo children to the node itself. Setting Clave makes the
' installation helper load web data, so Instalacion must exist first. Peso turns the base node's
' size in KB into readable text.
Imports System.Collections.ObjectModel
Imports VB = Microsoft.VisualBasic

Namespace Instalacion
Public Class NodoAplicacion
    Inherits NodoDirectorio

    Sub New(nombre As String)
        MyBase.New(Nothing, Nothing, nombre)
        ' Instalacion is created before anything else because the Clave setter calls
        ' Instalacion.CargarWeb.
        Instalacion = New NodoAplicacionInstalacion(Me)
        DirectorioScripts = New NodoDirectorio(Me, Me, "_scripts")
    End Sub

    Public Sub CargarXml(ByVal elementoXML As System.Xml.XmlElement)
        Dim miAplicacion As NodoAplicacion = Me

        With miAplicacion
            ' Clave is assigned first, so CargarWeb runs before the version fields below are set.
            .Clave = elementoXML.GetAttribute("Clave")
            ' GetAttribute returns an empty string for a missing attribute, and converting that to
            ' Integer or Boolean throws, so Major, Minor, Patch, Build and Obligada must be
            ' present.
            .Major = elementoXML.GetAttribute("Major")
            .Minor = elementoXML.GetAttribute("Minor")
            .Patch = elementoXML.GetAttribute("Patch")
            .Build = elementoXML.GetAttribute("Build")
            .Obligada = elementoXML.GetAttribute("Obligada")

            'cargar los nodos de script
            For Each elementoScriptXML As System.Xml.XmlElement In elementoXML.GetElementsByTagName("Script")
                ' GetElementsByTagName searches all descendants, so Script elements at any depth
                ' are collected, unlike the SelectNodes calls below, which take only direct
                ' children. Val takes the leading number of Tipo, and a missing attribute gives 0.
                Dim elementoScript As NodoScript

                ' Each Script needs an Instruccion child. If there is none, SelectSingleNode returns
                ' Nothing and InnerText throws.
                elementoScript = New NodoScript(miAplicacion, miAplicacion,
                                                   elementoScriptXML.GetAttribute("Nombre"),
                                                   Val(elementoScriptXML.GetAttribute("Tipo")),
                                                   elementoScriptXML.SelectSingleNode("Instruccion").InnerText)
                ' Only the first Instruccion descendant of each Variable is used; a Variable
                ' without one yields Nothing, and reading InnerText then throws.
                For Each elementoSqlVariableXML As System.Xml.XmlElement In elementoScriptXML.GetElementsByTagName("Variable")
                    elementoScript.Variables.Add(
                        New NodoScriptVariable(
                                elementoScript,
                                Val(elementoSqlVariableXML.GetAttribute("Tipo")),
                                 elementoSqlVariableXML.GetAttribute("Nombre"),
                                 elementoSqlVariableXML.GetElementsByTagName("Instruccion")(0).InnerText))
                Next
                ' Scripts go under DirectorioScripts, not into the application's own Ficheros.
                miAplicacion.DirectorioScripts.Ficheros.Add(elementoScript)
            Next

            'cargar los nodos de directorio
            For Each elementoDirectorioXML As System.Xml.XmlElement In elementoXML.SelectNodes("Directorio")
                ' Directories are added before files, each built by a NodoFichero factory with
                ' this node as both first arguments.
                Dim elementoDirectorio = NodoFichero.CrearDirectorioXML(miAplicacion, miAplicacion, elementoDirectorioXML)
                miAplicacion.Ficheros.Add(elementoDirectorio)
            Next

            'cargar los nodos de archivo
            For Each elementoArchivoXML As System.Xml.XmlElement In elementoXML.SelectNodes("Archivo")
                Dim elementoArchivo As NodoArchivo
                elementoArchivo = NodoFichero.CrearArchivoXML(miAplicacion, miAplicacion, elementoArchivoXML)
                miAplicacion.Ficheros.Add(elementoArchivo)
            Next
        End With

    End Sub

#Region "Propiedades"
    Private _Clave As String
    Public Property Clave As String
        Get
            Return _Clave
        End Get
        Set(ByVal value As String)
            _Clave = value
            _NCP("Clave")
            Me.Instalacion.CargarWeb()
        End Set
    End Property

    Private _Major As Integer
    Public Property Major As Integer
        Get
            Return _Major
        End Get
        Set(ByVal value As Integer)
            _Major = value
            _NCP("Major")
        End Set
    End Property

    Private _Minor As Integer
    Public Property Minor As Integer
        Get
            Return _Minor
        End Get
        Set(ByVal value As Integer)
            _Minor = value
            _NCP("Minor")
        End Set
    End Property

    Private _Patch As Integer
    Public Property Patch As Integer
        Get
            Return _Patch
        End Get
        Set(ByVal value As Integer)
            _Patch = value
            _NCP("Patch")
        End Set
    End Property

    Private _Build As Integer
    Public Property Build As Integer
        Get
            Return _Build
        End Get
        Set(ByVal value As Integer)
            _Build = value
            _NCP("Build")
        End Set
    End Property

    Private _Obligada As Boolean
    Public Property Obligada As Boolean
        Get
            Return _Obligada
        End Get
        Set(ByVal value As Boolean)
            _Obligada = value
            _NCP("Obligada")
        End Set
    End Property

    Public Property Errores As New ObservableCollection(Of String)

    Public Property Instalacion As NodoAplicacionInstalacion

    Public Property DirectorioScripts As NodoDirectorio

    Public Property MetodoProgreso As System.Action
#End Region

    Public ReadOnly Property Peso() As String
        Get
            ' Divides by 1024 at each step, so 1536 KB gives "1.50 MB" and 3,145,728 KB gives
            ' "3.00 GB". From 1024 GB upward a fixed text is returned.
            If MyBase.KB < 1024 Then
                Return String.Format("{0} KB", VB.Format(MyBase.KB, "0.00"))
            Else
                Dim tmpSize As Double
                tmpSize = MyBase.KB / 1024
                If tmpSize < 1024 Then
                    Return String.Format("{0} MB", VB.Format(tmpSize, "0.00"))
                Else
                    tmpSize /= 1024
                    If tmpSize < 1024 Then
                        Return String.Format("{0} GB", VB.Format(tmpSize, "0.00"))
                    Else
                        Return "Mucho, no seas bestia!"
                    End If
                End If
            End If
        End Get
    End Property


End Class

End Namespace
