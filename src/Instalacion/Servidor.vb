Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Instalacion
''' <summary>
''' A distribution server that holds the application packages, reached over HTTP or FTP.
''' </summary>
Public Class Servidor
    Public Enum TipoServidor
        Http
        Ftp
    End Enum

    Public Property Nombre As String
    Public Property Tipo As TipoServidor
    Public Property Url As String
    Public Property Usuario As String
    Public Property Contraseña As String
    Public Property PuertoFtp As Integer
    Public Property PuertoHttp As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills the server from one entry of the /servidores answer.
    ''' </summary>
    Public Sub New(json As JObject)
        Nombre = json("nombre")
        Tipo = If(LCase(CStr(json("tipo"))) = "ftp", TipoServidor.Ftp, TipoServidor.Http)
        Url = json("url")
        Usuario = json("usuario")
        Contraseña = json("contraseña")
        PuertoFtp = json("puerto_ftp")
        PuertoHttp = json("puerto_http")
    End Sub

    ''' <summary>
    ''' Downloads the text at url with this server's credentials.
    ''' </summary>
    Public Function ObtenerCadena(url As String) As String
        Using cliente As New WebClient
            cliente.Encoding = Encoding.UTF8
            cliente.Credentials = New NetworkCredential(Usuario, Contraseña)
            Return cliente.DownloadString(url)
        End Using
    End Function
End Class
End Namespace
