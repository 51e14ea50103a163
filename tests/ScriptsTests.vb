Imports System.Xml
Imports GalviLin.CapaDatos
Imports GalviLin.Instalacion
Imports Xunit

Public Class ScriptsTests
    <Fact>
    Public Sub Exportar_e_importar_conserva_scripts_y_variables()
        Dim origen As New NodoAplicacion("Origen")
        ' The type is given as the plain number 3, and the TSQL script below is expected to read
        ' back as 1, so types survive export as numbers.
        Dim conVariables As New NodoScript(origen, origen, "Clientes", 3, "CLA.I(VAR_total.Escalar())")
        conVariables.Variables.Add(New NodoScriptVariable(conVariables, NodoScriptVariable.TipoVariable.Python, "total", "select count(*) from clientes"))
        origen.DirectorioScripts.Ficheros.Add(conVariables)
        origen.DirectorioScripts.Ficheros.Add(New NodoScript(origen, origen, "Limpiar", NodoScript.TipoScript.TSQL, "delete from temporal"))

        Dim documento As New XmlDocument
        documento.AppendChild(NodoScript.XMLScripts(origen, documento))
        ' The second script, Limpiar, has no variables, so its exported element must contain no
        ' Variables element at all.
        Assert.Empty(DirectCast(documento.DocumentElement.ChildNodes(1), XmlElement).GetElementsByTagName("Variables"))

        Dim destino As New NodoAplicacion("Destino")
        ' Importing into a different application shows the scripts and variables are rebuilt from
        ' the XML alone.
        NodoScript.ImportarScripts(destino, documento)

        Dim scripts = destino.DirectorioScripts.Ficheros.Cast(Of NodoScript).ToList()
        Assert.Equal({"Clientes", "Limpiar"}, scripts.Select(Function(s) s.Nombre))
        Assert.Equal({3, 1}, scripts.Select(Function(s) s.Tipo))
        Assert.Equal({"CLA.I(VAR_total.Escalar())", "delete from temporal"}, scripts.Select(Function(s) s.Instruccion))
        Dim variable = Assert.Single(scripts(0).Variables)
        Assert.Equal("total", variable.Nombre)
        Assert.Equal(NodoScriptVariable.TipoVariable.Python, variable.Tipo)
        Assert.Equal("select count(*) from clientes", variable.Instruccion)
        Assert.Empty(scripts(1).Variables)
    End Sub

    <Fact>
    Public Sub Ejecutar_script_escribe_en_la_consola_con_sus_parametros_y_devuelve_los_errores()
        Dim app As New NodoAplicacion("App")
        ' The empty instruction does not matter here: the script only supplies the parameters for
        ' the code passed to Ejecutar.
        Dim script As New NodoScript(app, app, "Prueba", 3, "")
        Dim variable As New NodoScriptVariable(script, NodoScriptVariable.TipoVariable.Sql, "total", "select 1")
        script.Variables.Add(variable)
        Dim bd As New BaseDatos With {.Titulo = "Ventas", .Tipo = BaseDatos.TipoBaseDatos.MSSqlServer}

        Dim err As Exception = Nothing
        ' Parametros exposes the script as RTE, the database as BD and each variable as VAR_ plus
        ' its name; CLA.Escribir writes to the shared NodoScript.Consola.
        NodoScript.Ejecutar(script.Tipo, "CLA.Escribir('%s en %s con %s' % (RTE.Nombre, BD.Titulo, VAR_total.Nombre))", err, script.Parametros(bd, Nothing))
        Assert.Null(err)
        Assert.Contains("Prueba en Ventas con total", NodoScript.Consola.Salida)

        ' A Python exception is handed back through err instead of being thrown to the caller.
        NodoScript.EjecutarPython("raise ValueError('falla')", err, script.Parametros(bd, Nothing))
        Assert.Contains("falla", err.Message)
        ' After the run, BaseDatosActual is expected back at Nothing, and Escalar with no current
        ' database gives Nothing.
        Assert.Null(NodoScriptVariable.BaseDatosActual)
        Assert.Null(variable.Escalar())

        ' A TSQL script goes to the database (here one with no connection), not to Python.
        err = Nothing
        ' The stack trace naming EjecutarComando shows that the TSQL path failed inside the
        ' database command rather than in Python.
        NodoScript.Ejecutar(NodoScript.TipoScript.TSQL, "delete from temporal", err, script.Parametros(bd, Nothing))
        Assert.Contains("EjecutarComando", err.StackTrace)
    End Sub

    <Fact>
    Public Sub Consola_escribe_mensajes_con_y_sin_tiempo_banners_y_se_limpia()
        Dim consola As New Consola
        ' Passing False leaves out the time prefix, and a Nothing message is written as «Nada».
        consola.E("fallo", False)
        consola.I(Nothing, False)
        consola.E("medido")
        consola.I("informe")
        Dim lineas = consola.Salida.Split({Environment.NewLine}, StringSplitOptions.None)
        Assert.Equal("[e] fallo", lineas(0))
        Assert.Equal("[i] «Nada»", lineas(1))
        ' Timed lines start with the elapsed time as three-digit minutes, two-digit seconds and
        ' three-digit milliseconds.
        Assert.Matches("^\[\d{3}m \d{2}s \d{3}ms\] \[e\] medido$", lineas(2))
        Assert.Matches("^\[\d{3}m \d{2}s \d{3}ms\] \[i\] informe$", lineas(3))

        consola.Limpiar()
        Assert.Equal("", consola.Salida)

        ' An untimed banner is a line of dashes, the text, and another line of dashes followed by
        ' an empty line.
        consola.B("Inicio", False)
        Dim raya = "----------------------------------------"
        Assert.Equal(String.Join(Environment.NewLine, {raya, "Inicio", raya & vbNewLine, ""}), consola.Salida)
        consola.Limpiar()
        consola.B("Fin")
        lineas = consola.Salida.Split({Environment.NewLine}, StringSplitOptions.None)
        Assert.Matches("^\[\d{3}m \d{2}s \d{3}ms\]\s*$", lineas(1))
        Assert.Equal("Fin", lineas(3))
    End Sub
End Class
