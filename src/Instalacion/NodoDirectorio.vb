' Builds a node tree from a folder on disk. It walks subfolders depth-first, adding each subfolder
' as a nested directory node and each file as a file node with its path and size. Any file named
' after the application with an .exe extension supplies the application's version numbers.
' TotalArchivos counts file nodes through the whole subtree.
Imports System.IO.Compression
Imports System.Reflection

Namespace Instalacion
    Public Class NodoDirectorio
        Inherits NodoFichero

        Public Property Ficheros As ObjectModel.ObservableCollection(Of NodoFichero)


        Public Sub New(aplicacion As NodoAplicacion, nodoContenedor As Nodo, nombre As String)
            MyBase.new(aplicacion, nodoContenedor, nombre)
            Ficheros = New ObjectModel.ObservableCollection(Of NodoFichero)
        End Sub

        Public Sub CargarDirectorio(directorio As String)
            Dim rutaDirectorio As String = If(directorio.EndsWith("\"), directorio, String.Format("{0}\", directorio))
            Dim directorioActual As New IO.DirectoryInfo(rutaDirectorio)
            ' The application node passes itself down, so every node created below it at any depth
            ' shares one application reference.
            Dim aplicacionNodo As NodoAplicacion = If(TypeOf Me Is NodoAplicacion, DirectCast(Me, NodoAplicacion), Aplicacion)
            For Each d As IO.DirectoryInfo In directorioActual.GetDirectories
                Dim subNodo = New NodoDirectorio(aplicacionNodo, Me, d.Name)
                subNodo.RutaLocal = d.FullName
                Ficheros.Add(subNodo)
                Dim subNodoDir As String = If(d.FullName.EndsWith("\"), d.FullName, String.Format("{0}\", d.FullName))
                subNodo.CargarDirectorio(subNodoDir)
            Next
            For Each f As IO.FileInfo In directorioActual.GetFiles

                Dim subArchivo As New NodoArchivo(aplicacionNodo, Me, f.Name)
                subArchivo.RutaLocal = f.fullname
                subArchivo.Tamaño = f.Length
                Ficheros.Add(subArchivo)

                If UCase(f.Name) = UCase(String.Format("{0}.exe", aplicacionNodo.Nombre)) Then
                    Try
                        Dim n As AssemblyName = AssemblyName.GetAssemblyName(f.FullName)
                        aplicacionNodo.Major = n.Version.Major()
                        aplicacionNodo.Minor = n.Version.Minor()
                        aplicacionNodo.Patch = n.Version.Build()
                        aplicacionNodo.Build = n.Version.MinorRevision()
                    Catch ex As Exception

                    End Try
                End If

            Next
        End Sub

        Public ReadOnly Property TotalArchivos As Integer
            Get
                Dim total As Integer = 0
                total += (From f In Ficheros Where TypeOf f Is NodoArchivo Select 1).Sum
                ' The count recurses into subfolders, so a folder with two files and a subfolder
                ' holding three reports five, and an empty folder reports 0.
                total += (From f In Ficheros Where TypeOf f Is NodoDirectorio Select Val(DirectCast(f, NodoDirectorio).TotalArchivos.ToString)).Sum
                Return total
            End Get
        End Property


    End Class

End Namespace
