' Lists a script's variables and edits the Instruccion of the selected one in a single shared
' editor. On selection change the outgoing variable receives the editor text and the incoming
' variable's text is loaded into the editor. Key presses also copy the editor text into the
' selected variable after a short wait, so edits reach it without changing selection.
' ElementoSeleccionado is re-notified after each add, remove and selection change.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalviLin.Instalacion

Namespace Ventana
Public Class vnaEditarVariables
    Inherits Base

    Property Script As Instalacion.NodoScript
        Get
            Return Me.DataContext
        End Get
        Set(value As Instalacion.NodoScript)
            Me.DataContext = value
            _NCP("Script")
        End Set
    End Property
    ReadOnly Property ElementoSeleccionado As Boolean
        Get
            ' icVariables can be Nothing before the window content is built; both selection
            ' properties then report no selection.
            If icVariables Is Nothing Then Return False Else Return Not icVariables.SelectedItem Is Nothing
        End Get
    End Property
    ReadOnly Property VariableSeleccionada As NodoScriptVariable
        Get
            If icVariables Is Nothing Then Return Nothing Else Return icVariables.SelectedItem
        End Get
    End Property

    Private Sub vna_Closing(sender As Object, e As CancelEventArgs)
        ' Clearing the selection raises SelectionChanged with the current variable as removed
        ' item, which stores the editor text into it before closing.
        icVariables.SelectedItem = Nothing
    End Sub

    Private Sub vna_Loaded(sender As Object, e As RoutedEventArgs)
        icVariables.SelectedIndex = 0
    End Sub

    Private Sub btnSalir_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnAñadir_Click(sender As Object, e As RoutedEventArgs)
        ' New variables always start as Sql type named "Nuevo" and are appended without being
        ' selected.
        Dim variable As New NodoScriptVariable(Script, NodoScriptVariable.TipoVariable.Sql, "Nuevo")
        Script.Variables.Add(variable)
        _NCP("ElementoSeleccionado")
    End Sub

    Private Sub btnDescartar_Click(sender As Object, e As RoutedEventArgs)
        If MsgBox("¿Desea descartar la variable?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Script.Variables.Remove(icVariables.SelectedItem)
            _NCP("ElementoSeleccionado")
        End If
    End Sub

    Private Sub icVariables_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Only the first removed and first added item are used, matching a single-selection list.
        Dim itemQuitado As NodoScriptVariable = If(e.RemovedItems.Count > 0, e.RemovedItems.Item(0), Nothing)
        Dim itemAgregado As NodoScriptVariable = If(e.AddedItems.Count > 0, e.AddedItems.Item(0), Nothing)
        If Not itemQuitado Is Nothing Then
            itemQuitado.Instruccion = editor.Text
        End If
        If Not itemAgregado Is Nothing Then
            editor.Text = itemAgregado.Instruccion
        End If
        _NCP("ElementoSeleccionado")
    End Sub

    Private Sub editor_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If VariableSeleccionada Is Nothing Then Return
        ' PreviewKeyDown fires before the key reaches the editor, so the 100 ms wait lets the
        ' keystroke land first; VariableSeleccionada is read again afterwards, so the text goes to
        ' whatever variable is selected then.
        _ASC(Sub()
                 System.Threading.Thread.Sleep(100)
                 _SYC(Sub()
                          VariableSeleccionada.Instruccion = editor.Text
                      End Sub)

             End Sub)
    End Sub
End Class
End Namespace
