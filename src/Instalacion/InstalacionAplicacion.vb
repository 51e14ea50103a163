' Describes one application to install: its local directory, name, version, ZIP package path and
' files. The constructor creates the file list empty, so it is not Nothing from the start.
Namespace Instalacion

Public Class InstalacionAplicacion
#Region "Propiedades"
    Public Property DirectorioLocal As String
    Public Property Nombre As String
    Public Property Version As String
    Public Property ArchivoZip As String
    Public Property Archivos As Collections.ObjectModel.ObservableCollection(Of InstalacionArchivo)
#End Region

    Public Sub New(ByVal directorioLocal As String)
        Me.DirectorioLocal = directorioLocal
        Me.Archivos = New Collections.ObjectModel.ObservableCollection(Of InstalacionArchivo)
    End Sub

End Class
End Namespace
