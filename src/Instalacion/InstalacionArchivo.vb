Namespace Instalacion

''' <summary>
''' Describes one file of an application package.
''' </summary>
Public Class InstalacionArchivo
#Region "Propiedades"
    ''' <summary>
    ''' Aplicación de la instalación
    ''' </summary>
    Public Property Aplicacion As InstalacionAplicacion
    ''' <summary>
    ''' Ruta local completa del archivo
    ''' </summary>
    Public Property ArchivoLocal As String
    ''' <summary>
    ''' Ruta relativa del archivo en el paquete ZIP
    ''' </summary>
    Public Property RutaZip As String
    ''' <summary>
    ''' Nombre del archivo en la instalación
    ''' </summary>
    Public Property Nombre As String
    ''' <summary>
    ''' Para ejecutar antes de la instalación del archivo
    ''' </summary>
    Public Property RC As Boolean
    ''' <summary>
    ''' Forzar la instalación de un archivo si ya está registrado
    ''' </summary>
    Public Property RN As Boolean
    ''' <summary>
    ''' Para detener la instalación si no se pudo ejecutar
    ''' </summary>
    Public Property SE As Boolean
#End Region

    ''' <summary>
    ''' Only ArchivoLocal is set here; every other property stays Nothing or False until assigned.
    ''' </summary>
    Sub New(ByVal archivoLocal As String)
        Me.ArchivoLocal = archivoLocal
    End Sub
End Class
End Namespace
