' Holds scripts attached to an application; each script has a type, its text and a list of
' variables, and can be written to and read from XML. Parametros sets up the shared state a run
' needs and builds the named values handed to the script. Ejecutar or EjecutarPython then runs the
' text in an IronPython engine with those values as variables. XMLScripts and ImportarScripts
' write and read the same Script, Instruccion and Variable layout.
Imports System.Text
Imports System.Windows.Threading
Imports System.Xml
Imports GalviLin.CapaDatos

Namespace Instalacion
    Public Class NodoScript
        Inherits NodoArchivo

        Public Enum TipoScript
            TSQL = 1
            Powershell = 2
        End Enum

        ''' <summary>
        ''' Shared by every script and every run; Parametros replaces its Despachador each time.
        ''' </summary>
        Public Shared Property Consola As Consola = New Consola()
        Public Property Tipo As Integer
        Public Property Variables As New ObjectModel.ObservableCollection(Of NodoScriptVariable)

        Private _Instruccion As String
        Public Property Instruccion As String
            Get
                Return Me._Instruccion
            End Get
            Set(value As String)
                Me._Instruccion = value
            End Set
        End Property


        ''' <summary>
        ''' Types 1 and 2 match TipoScript, type 3 has its own icon and extension, and any other
        ''' value falls to a default.
        ''' </summary>
        Public ReadOnly Property Icono As Uri
            Get
                Select Case Me.Tipo
                    Case 1 : Return New Uri("http://img.icons8.com/color/16/000000/query-inner-join.png")
                    Case 2 : Return New Uri("http://img.icons8.com/color/16/000000/powershell.png")
                    Case 3 : Return New Uri("http://img.icons8.com/color/16/000000/python.png")
                    Case Else : Return New Uri("http://img.icons8.com/color/16/000000/poo.png")
                End Select
            End Get
        End Property

        Public ReadOnly Property Extension As String
            Get
                Select Case Me.Tipo
                    Case 1 : Return "sql"
                    Case 2 : Return "ps"
                    Case 3 : Return "py"
                    Case Else : Return "txt"
                End Select
            End Get
        End Property

        Public Sub New(aplicacion As NodoAplicacion, nodoContenedor As Nodo, nombre As String, tipo As Integer, instruccion As String)
            MyBase.new(aplicacion, nodoContenedor, nombre)
            Me.Tipo = tipo
            Me.Instruccion = instruccion

        End Sub

        ''' <summary>
        ''' Sets the static BaseDatosActual and the console's Despachador, and EjecutarPython clears
        ''' BaseDatosActual afterwards, so each run needs a fresh call. It returns anonymous objects
        ''' with Nombre and Valor: RTE, CLA and BD first, then one entry per variable, so a variable
        ''' named X is visible to the script as VAR_X.
        ''' </summary>
        Public Function Parametros(baseDatos As BaseDatos, despachador As Dispatcher) As Object()
            NodoScriptVariable.BaseDatosActual = baseDatos
            Consola.Despachador = despachador

            Dim predeterminados As Object() = {
                New With {.Nombre = "RTE", .Valor = Me},
                New With {.Nombre = "CLA", .Valor = Consola},
                New With {.Nombre = "BD", .Valor = baseDatos}
            }

            Dim todosLosParametros As New List(Of Object)
            todosLosParametros.AddRange(predeterminados)

            For Each p As NodoScriptVariable In Me.Variables
                todosLosParametros.Add(New With {.Nombre = String.Format("VAR_{0}", p.Nombre), .Valor = p})
            Next

            Return todosLosParametros.ToArray

        End Function

        ''' <summary>
        ''' Each call builds a new engine and scope, so no variables carry over between runs. Every
        ''' item in parametros must expose Nombre and Valor, read late-bound, and a later item with
        ''' the same Nombre replaces an earlier one.
        ''' </summary>
        Public Shared Function EjecutarPython(script As String, ByRef exc As Exception, ParamArray parametros() As Object) As String
            Dim motor As Microsoft.Scripting.Hosting.ScriptEngine = IronPython.Hosting.Python.CreateEngine()
            Dim ambiente As Microsoft.Scripting.Hosting.ScriptScope = motor.CreateScope()
            Dim fuente As Microsoft.Scripting.Hosting.ScriptSource = motor.CreateScriptSourceFromString(script)
            IronPython.Hosting.Python.ImportModule(ambiente, "clr")
            IronPython.Hosting.Python.ImportModule(ambiente, "sys")

            If parametros IsNot Nothing Then
                For Each p In parametros
                    ambiente.SetVariable(p.Nombre, p.Valor)
                Next
            End If

            ' The timer starts after the engine and variables are ready, so only execution is
            ' measured; the console's Medidor restarts at the same moment.
            Dim sw As New Stopwatch
            sw.Start()
            NodoScript.Consola.Medidor.Restart()

            ' Errors are stored in exc rather than thrown, and the time is still returned. exc is
            ' only assigned on failure, so callers must clear it before the call.
            Try
                fuente.Execute(ambiente)
            Catch ex As Exception
                exc = ex
            End Try

            sw.Stop()
            ' Clears the database set by Parametros whether or not the script failed.
            NodoScriptVariable.BaseDatosActual = Nothing
            Dim r_tiempo As New StringBuilder
            ' Builds the text from the elapsed parts: 65.03 seconds gives 1m 5s 30ms. Hours are
            ' dropped, since Minutes only holds 0 to 59.
            r_tiempo.Append(Format(sw.Elapsed.Minutes, "##0m "))
            r_tiempo.Append(Format(sw.Elapsed.Seconds, "#0s "))
            r_tiempo.Append(Format(sw.Elapsed.Milliseconds, "##0ms"))
            Return r_tiempo.ToString

        End Function

        ''' <summary>
        ''' Runs a script by its type. TSQL text goes to the BD parameter's EjecutarComando, through
        ''' EjecutarPython so the time and errors come back the same way; other types run as Python.
        ''' </summary>
        Public Shared Function Ejecutar(tipo As Integer, script As String, ByRef exc As Exception, ParamArray parametros() As Object) As String
            If tipo <> TipoScript.TSQL Then Return EjecutarPython(script, exc, parametros)
            ' The script text is appended as the last variable, SQL, so it overrides any SQL entry
            ' the caller passed. Concat needs a non-Nothing array.
            Return EjecutarPython("BD.EjecutarComando(SQL)", exc, parametros.Concat(New Object() {New With {.Nombre = "SQL", .Valor = script}}).ToArray())
        End Function


        Public Shared Function XMLScripts(aplicacion As NodoAplicacion, documento As XmlDocument) As XmlElement
            Dim elementoScripts As XmlElement = documento.CreateElement("Scripts")

            ' Each entry is converted to NodoScript without a check, so any other node in
            ' DirectorioScripts makes this throw.
            For Each sn As Nodo In aplicacion.DirectorioScripts.Ficheros
                Dim scriptNodo As NodoScript = sn

                Dim xmlNodo As XmlElement = documento.CreateElement("Script")
                elementoScripts.AppendChild(xmlNodo)

                ' The script's Instruccion is appended before Variables. Readers take the
                ' Script's own Instruccion child, not a variable's.
                Dim xmlNodoInstruccion As XmlElement = documento.CreateElement("Instruccion")
                xmlNodo.AppendChild(xmlNodoInstruccion)
                xmlNodoInstruccion.InnerText = scriptNodo.Instruccion
                xmlNodo.SetAttribute("Nombre", scriptNodo.Nombre)
                xmlNodo.SetAttribute("Tipo", scriptNodo.Tipo)


                If scriptNodo.Variables.Count > 0 Then
                    Dim xmlVariables As XmlElement = documento.CreateElement("Variables")
                    xmlNodo.AppendChild(xmlVariables)
                    For Each v As NodoScriptVariable In scriptNodo.Variables

                        Dim xmlVariable As XmlElement = documento.CreateElement("Variable")
                        xmlVariables.AppendChild(xmlVariable)
                        ' Any nonzero variable type is stored as 1, so type 2 comes back as 1 on
                        ' import.
                        xmlVariable.SetAttribute("Tipo", If(v.Tipo = 0, 0, 1))
                        xmlVariable.SetAttribute("Nombre", v.Nombre)

                        Dim xmlVariableInstruccion As XmlElement = documento.CreateElement("Instruccion")
                        xmlVariable.AppendChild(xmlVariableInstruccion)
                        xmlVariableInstruccion.InnerText = v.Instruccion

                    Next
                End If
            Next
            Return elementoScripts
        End Function

        ''' <summary>
        ''' Adds to the scripts already present without checking names, so importing the same
        ''' document twice duplicates each script.
        ''' </summary>
        Public Shared Sub ImportarScripts(aplicacion As NodoAplicacion, documento As XmlDocument)

            If aplicacion Is Nothing Then
                MsgBox("Seleccione una aplicación primero")
                Exit Sub
            End If

            For Each scriptX As XmlElement In documento.GetElementsByTagName("Script")
                Dim nombre As String = scriptX.GetAttribute("Nombre")
                ' Val turns a non-numeric Tipo into 0.
                Dim tipo As Integer = Val(scriptX.GetAttribute("Tipo"))
                Dim instruccion As String = scriptX.SelectSingleNode("Instruccion").InnerText
                Dim scriptNodo = New NodoScript(aplicacion, aplicacion, nombre, tipo, instruccion)
                aplicacion.DirectorioScripts.Ficheros.Add(scriptNodo)

                ' Only the first Variables element under the script is read.
                Dim xmlVariables As XmlNodeList = scriptX.GetElementsByTagName("Variables")
                If xmlVariables.Count > 0 Then
                    For Each variableX As XmlElement In DirectCast(xmlVariables(0), XmlElement).GetElementsByTagName("Variable")
                        Dim tipoVariable As Integer = Val(variableX.GetAttribute("Tipo"))
                        Dim nombreVariable As String = variableX.GetAttribute("Nombre")
                        Dim instruccionVariable As String = variableX.GetElementsByTagName("Instruccion")(0).InnerText
                        Dim variable As New NodoScriptVariable(scriptNodo, tipoVariable, nombreVariable, instruccionVariable)
                        scriptNodo.Variables.Add(variable)

                    Next
                End If

            Next

        End Sub

    End Class

End Namespace
