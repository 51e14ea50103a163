' Edits the script held as the window's DataContext in an AvalonEdit editor, with highlighting
' chosen from the script's type, and lets the user save the text back, test-run it against a
' database entry, or open the variables window for the same script. Editor text and
' Script.Instruccion stay separate until Guardar copies one into the other, and Salir compares
' them to warn about unsaved changes. A test run clears Habilitado, writes a header, the elapsed
' time and a separator line to the shared console, and sets Habilitado back in a Finally block.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ICSharpCode.AvalonEdit
Imports ICSharpCode.AvalonEdit.Highlighting
Imports GalviLin.Instalacion

Namespace Ventana
Public Class vnaEditarScript
    Inherits Base

    ''' <summary>
    ''' Reads and writes DataContext directly, so assigning a different script raises
    ''' DataContextChanged and Me_DataContextChanged reloads the editor from it.
    ''' </summary>
    Property Script As Instalacion.NodoScript
        Get
            Return Me.DataContext
        End Get
        Set(value As Instalacion.NodoScript)
            Me.DataContext = value
            _NCP("Script")
        End Set
    End Property

    Private _Habilitado As Boolean = True
    Property Habilitado As Boolean
        Get
            Return _Habilitado
        End Get
        Set(value As Boolean)
            _Habilitado = value
            _NCP("Habilitado")
        End Set
    End Property

    ''' <summary>
    ''' The console is shared through NodoScript rather than owned by this window, so output from
    ''' every run, and Limpiar, act on the same console.
    ''' </summary>
    Public ReadOnly Property Consola As Instalacion.Consola
        Get
            Return Instalacion.NodoScript.Consola
        End Get
    End Property

    Public ReadOnly Property BasesDatos As ObjectModel.ObservableCollection(Of CapaDatos.BaseDatos)
        Get
            ' A new collection is built on every read, holding only the databases whose Usar is
            ' True at that moment.
            Return New ObjectModel.ObservableCollection(Of CapaDatos.BaseDatos)(From bd As CapaDatos.BaseDatos In CapaDatos.BaseDatos.BasesDatos Where bd.Usar)
        End Get
    End Property
    Private Sub Me_DataContextChanged() Handles Me.DataContextChanged

        ' With no script the editor is left as it was, and only the Habilitado notification below
        ' is raised.
        If Script Is Nothing Then
        Else
            Dim TipoSyntaxHighlighting As String = "Python"

            ' Only TSQL and Powershell get their own definitions; every other type, including
            ' unknown ones, falls back to Python, e.g. Powershell maps to "PowerShell".
            Select Case Script.Tipo
                Case Instalacion.NodoScript.TipoScript.TSQL
                    TipoSyntaxHighlighting = "TSQL"
                Case Instalacion.NodoScript.TipoScript.Powershell
                    TipoSyntaxHighlighting = "PowerShell"
                Case Else
                    TipoSyntaxHighlighting = "Python"
            End Select

            editor.SyntaxHighlighting = HighlightingManager.Instance.GetDefinition(TipoSyntaxHighlighting)
            editor.Text = Script.Instruccion
        End If

        _NCP("Habilitado")
    End Sub

    Private Sub btnSalir_Click(sender As Object, e As RoutedEventArgs)
        ' Any difference from the stored text triggers the prompt, and any answer other than Yes
        ' keeps the window open.
        If editor.Text <> Script.Instruccion Then
            If MsgBox("¿Desea salir sin guardar los cambios?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Return
            End If
        End If

        Me.Close()
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As RoutedEventArgs)
        ' The only place editor text reaches the script; closing any other way leaves
        ' Script.Instruccion unchanged.
        Script.Instruccion = editor.Text
        Me.Close()
    End Sub

    Private Sub MenuItemProbar_Click(sender As Object, e As RoutedEventArgs)
        Dim tiempo As String = "000m 00s 000ms"
        ' The editor text, script type and parameters are read here, outside the lambda, so the
        ' run uses the unsaved editor text.
        Dim instruccion As String = editor.Text
        Dim tipo As Integer = Script.Tipo
        ' sender is late-bound: its DataContext is the database entry of the clicked menu item,
        ' whose Titulo and Tipo are also printed in the header below.
        Dim Parametros = Script.Parametros(sender.DataContext, Me.Dispatcher)
        _ASC(Sub()
                 Try
                     Dim err As Exception

                     _SYC(Sub() Habilitado = False)
                     _SYC(Sub() NodoScript.Consola.Escribir($"Ejecutando: '{Script.Nombre}'", False))
                     _SYC(Sub() NodoScript.Consola.Escribir($"Base Datos: '{sender.DataContext.Titulo}'", False))
                     _SYC(Sub() NodoScript.Consola.Escribir($"Tipo:       '{sender.DataContext.Tipo.ToString}'{vbNewLine}", False))
                     System.Threading.Thread.Sleep(500)

                     err = Nothing
                     ' Returns the elapsed time as text; if err is set after the call it is
                     ' rethrown so the Catch handles it like any other exception.
                     tiempo = NodoScript.Ejecutar(tipo, instruccion, err, Parametros)
                     If err IsNot Nothing Then Throw err

                     _SYC(Sub() NodoScript.Consola.Escribir($"{vbNewLine}Termina En: '{tiempo}'", False))
                 Catch ex As Exception
                     NodoScript.Consola.E(ex.Message, True)
                     ' If Ejecutar failed, tiempo still holds its initial "000m 00s 000ms", so
                     ' that is what the footer shows.
                     _SYC(Sub() NodoScript.Consola.Escribir($"{vbNewLine}Termina En: '{tiempo}'", False))
                 Finally
                     ' Runs on success and failure alike, so the window is always re-enabled and
                     ' the separator line written after a test run.
                     _SYC(Sub() Habilitado = True)
                     _SYC(Sub() NodoScript.Consola.Escribir("----------------------------------------", False))
                 End Try

             End Sub)
    End Sub

    Private Sub btnLimpiar_Click(sender As Object, e As RoutedEventArgs)
        NodoScript.Consola.Limpiar()
    End Sub

    Private Sub btnVariables_Click(sender As Object, e As RoutedEventArgs)
        ' Each click opens a new window on the same Script object, so variable edits made there
        ' apply directly to this script.
        Dim vnaEditVariable As New vnaEditarVariables
        vnaEditVariable.Script = Script
        vnaEditVariable.Show()
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Scrolls the console box to its end on every text change, keeping the newest output
        ' visible.
        Dim tb As TextBox = sender
        tb.ScrollToEnd()
    End Sub

End Class
End Namespace
