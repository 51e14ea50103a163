' Installs the listed applications: it records the install folders in the registry, extracts each
' application's files from its zip archive, and then registers the files flagged as components as
' COM+ applications through System.EnterpriseServices. Success or the first error is reported in a
' message box.
Imports System.EnterpriseServices
Imports System.IO
Imports System.IO.Compression
Imports System.Windows

Namespace Ventana
Partial Public Class vnaArchivos
  Inherits Base
  ''' <summary>
  ''' Exposes the shared Application.Apps collection, so the bindings list the same items the
  ''' installer loops over.
  ''' </summary>
  Public ReadOnly Property Aplicaciones As Collections.ObjectModel.ObservableCollection(Of Instalacion.InstalacionAplicacion)
    Get
      Return Application.Apps
    End Get
  End Property

  Private Sub btnInstalar_Click(sender As Object, e As RoutedEventArgs)
    Try
      Dim pathInstalacion = Application.RutaInstalacion

      Application.RegistroHCAI.SetValue("directorio_instalacion", pathInstalacion)
      ' The dependency folder is the Dependencias subfolder of the install path, e.g. D:\App gives
      ' D:\App\Dependencias.
      Application.RegistroHCAI.SetValue("directorio_dependencias", String.Format("{0}\Dependencias", pathInstalacion))

      For Each aplicacion In Aplicaciones
        ' Each archive is opened per application and closed by Using before the next;
        ' FileMode.Open throws if the zip is missing, ending the whole run.
        Using stream As New System.IO.FileStream(aplicacion.ArchivoZip, IO.FileMode.Open)
          Dim zipArchivo As New ZipArchive(stream)

          For Each archivo In aplicacion.Archivos
            ' An existing local file is kept unless its SE flag is set, in which case it is
            ' overwritten.
            If File.Exists(archivo.ArchivoLocal) AndAlso Not archivo.SE Then
              Continue For
            End If

            Dim carpeta = Path.GetDirectoryName(archivo.ArchivoLocal)
            If Not Directory.Exists(carpeta) Then
              Directory.CreateDirectory(carpeta)
            End If

            Dim entry = zipArchivo.GetEntry(archivo.RutaZip)
            ' A missing entry aborts the run; files already extracted stay on disk.
            If entry Is Nothing Then Throw New FileNotFoundException(String.Format("{0} no está en {1}", archivo.RutaZip, aplicacion.ArchivoZip))
            entry.ExtractToFile(archivo.ArchivoLocal, True)
          Next
        End Using
      Next

      'Registro Componentes
      For Each aplicacion In Aplicaciones
        ' Registration starts only after every archive has been extracted, so each component's
        ' file exists when it is registered.
        For Each archivo In aplicacion.Archivos
          If archivo.RC Then
            Dim registroHelper As New RegistrationHelper
            Dim app = Path.GetFileNameWithoutExtension(archivo.ArchivoLocal)
            ' The COM+ application is named after the file, e.g. Foo.dll goes into application
            ' Foo, created if absent.
            Dim config As New RegistrationConfig With {
                .Application = app,
                .AssemblyFile = archivo.ArchivoLocal,
                .InstallationFlags = InstallationFlags.FindOrCreateTargetApplication
              }

            registroHelper.InstallAssemblyFromConfig(config)
          End If
        Next
      Next

      MsgBox("Proceso completado!")
      Close()
    Catch ex As Exception
      ' Any failure ends here, so the window stays open and the later steps, including
      ' registration, are skipped.
      MsgBox(String.Format("Instalar: {0}", ex.Message))
    End Try
  End Sub

  Private Sub btnSalir_Click(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub
End Class
End Namespace
