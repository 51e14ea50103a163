' Manages the registered database servers and their databases. It builds a flat, grouped list for
' binding, adds an Access file or a SQL Server, and removes servers or databases, keeping the
' registry and the shared Servidor and BaseDatos collections in step. After each change the cached
' list is cleared and a change notice is raised, so the binding reads a rebuilt list.
Imports GalviLin.CapaDatos
Imports System.IO
Imports System.Windows
Imports System.Windows.Data

Namespace Ventana
Partial Public Class vnaBasesDatos
  Inherits Base
  ''' <summary>
  ''' Cache for BasesDatos; Nothing forces the next read to rebuild it from the servers.
  ''' </summary>
  Private _BasesDatos As ObjectModel.ObservableCollection(Of Object)
  Public ReadOnly Property BasesDatos As ObjectModel.ObservableCollection(Of Object)
    Get
      If _BasesDatos IsNot Nothing Then Return _BasesDatos

      Dim source As New List(Of Object)
      For Each x In Servidor.ServidoresBD
        ' Each item pairs a server with one of its databases, so a server with three databases
        ' gives three items; the handlers below read these property names.
        source.AddRange((From y In x.BasesDatos Select New With {.servidor = x, .basedatos = y}).ToArray)
      Next

      _BasesDatos = New ObjectModel.ObservableCollection(Of Object)(source)
      Dim view = CollectionViewSource.GetDefaultView(_BasesDatos)
      ' Grouping by servidor shows the databases under their server's header.
      view.GroupDescriptions.Add(New PropertyGroupDescription("servidor"))

      Return _BasesDatos
    End Get
  End Property

  Private Sub btnSalir_Click(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

  Private Sub btnServidorEliminar_Click(sender As Object, e As RoutedEventArgs)
    ' The button sits in a group header, whose DataContext is the view group; its Name is the
    ' group key, the server.
    Dim servidorBD As Servidor = sender.DataContext.Name
    Servidor.ServidoresBD.Remove(servidorBD)
    ' Registry subkeys use the name with backslashes as underscores, e.g. PC\SQLEXPRESS becomes
    ' PC_SQLEXPRESS; False means a missing key is not an error.
    Application.RegistroServidoresBD.DeleteSubKeyTree(servidorBD.Nombre.Replace("\", "_"), False)
    For Each bd In servidorBD.BasesDatos
      BaseDatos.BasesDatos.Remove(bd)
    Next

    _BasesDatos = Nothing
    _NCP("BasesDatos")
  End Sub

  Private Sub btnBaseDatosEliminar_Click(sender As Object, e As RoutedEventArgs)
    ' A row's DataContext is one anonymous item, so basedatos is the database it shows.
    Dim bd As BaseDatos = sender.DataContext.basedatos
    bd.Servidor.BasesDatos.Remove(bd)
    bd.Servidor.Registro.DeleteSubKeyTree(bd.Titulo.Replace("\", "_"), False)
    BaseDatos.BasesDatos.Remove(bd)

    _BasesDatos = Nothing
    _NCP("BasesDatos")
  End Sub

  Private Sub btnAccess_Click(sender As Object, e As RoutedEventArgs)
    Dim dialogo As New Forms.OpenFileDialog
    If dialogo.ShowDialog <> Forms.DialogResult.OK Then Return

    Dim db As New BaseDatos(Servidor.ServidorAccess,
                            BaseDatos.TipoBaseDatos.MSAccess,
                            dialogo.FileName,
                            Path.GetFileNameWithoutExtension(dialogo.FileName))

    ' Registrar runs only if Validar returns without throwing.
    db.Validar()
    Servidor.ServidorAccess.Registrar()

    _BasesDatos = Nothing
    _NCP("BasesDatos")
  End Sub

  Private Sub btnSql_Click(sender As Object, e As RoutedEventArgs)
    Try
      Dim vna As New vnaSqlServer

      If vna.ShowDialog Then
        ' Names are compared case-insensitively, so server and SERVER count as duplicates.
        Dim existente = (From x In Servidor.ServidoresBD Where UCase(x.Nombre) = UCase(vna.Servidor)).FirstOrDefault
        If existente IsNot Nothing Then Throw New Exception(String.Format("El servidor {0}, ya existe!", vna.Servidor))

        Dim nuevoServidor As Servidor
        ' A trusted connection uses the two-argument constructor; otherwise user and password are
        ' passed.
        If vna.Confianza Then
          nuevoServidor = New Servidor(vna.Servidor, vna.Confianza)
        Else
          nuevoServidor = New Servidor(vna.Servidor, vna.Usuario, vna.Contraseña)
        End If
        ' Databases are loaded before saving, so a server with no usable database is rejected and
        ' never registered or listed.
        nuevoServidor.ActualizarBDs()
        If nuevoServidor.BasesDatos.Count < 1 Then Throw New Exception("El servidor seleccionado no tiene ninguna base de datos válida.")

        nuevoServidor.Registrar()
        Servidor.ServidoresBD.Add(nuevoServidor)

        _BasesDatos = Nothing
        _NCP("BasesDatos")
      End If
    Catch ex As Exception
      MsgBox(String.Format("btnSql_Click: {0}", ex.Message))
    End Try
  End Sub
End Class
End Namespace
