' Provides a dialog for entering SQL Server connection details, with the server, authentication
' choice and credentials exposed as properties that read and write the dialog's controls directly.
' Toggling trusted authentication passes VisibilidadCredenciales to _NCP, and that property hides
' or shows the user and password fields. The test button builds a connection string from the
' current values and opens a real connection, then reports either success or the error message.
Imports System.Data.SqlClient

Namespace Ventana
Public Class vnaSqlServer
    Inherits Base

    Public Property Servidor As String
        Get
            Return txtServidor.Text
        End Get
        Set(value As String)
            txtServidor.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The setter passes VisibilidadCredenciales to _NCP after changing the toggle, so the
    ''' credential fields follow a change made in code just as btnConfianza_Click does for a click.
    ''' </summary>
    Public Property Confianza As Boolean
        Get
            Return btnConfianza.IsChecked.Value
        End Get
        Set(value As Boolean)
            btnConfianza.IsChecked = value
            _NCP("VisibilidadCredenciales")
        End Set
    End Property

    Public Property Usuario As String
        Get
            Return txtUsuario.Text
        End Get
        Set(value As String)
            txtUsuario.Text = value
        End Set
    End Property

    Public Property Contraseña As String
        Get
            Return txtContraseña.Password
        End Get
        Set(value As String)
            txtContraseña.Password = value
        End Set
    End Property

    Public ReadOnly Property VisibilidadCredenciales As Visibility
        Get
            ' An unset (null) toggle counts as not trusted here, so the credentials stay visible.
            If btnConfianza.IsChecked Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

#Region "Eventos"
    Private Sub btnSalir_Click(sender As Object,
                               e As System.Windows.RoutedEventArgs)
        Me.Close()

    End Sub

    Private Sub btnAceptar_Click(sender As Object,
                                 e As System.Windows.RoutedEventArgs)
        ' Setting DialogResult to True closes a window shown with ShowDialog and returns True to
        ' the caller, who then reads the properties.
        DialogResult = True

    End Sub

    Private Sub btnConfianza_Click(sender As Object,
                                   e As System.Windows.RoutedEventArgs)
        _NCP("VisibilidadCredenciales")

    End Sub

    Private Sub btnProbar_Click(sender As Object,
                                e As System.Windows.RoutedEventArgs)
        Try
            Dim scsb As New SqlConnectionStringBuilder With {.DataSource = Me.Servidor}

            ' With trusted authentication Windows credentials are used and the user and password
            ' fields are ignored; otherwise the fields go into the connection string as a SQL
            ' login.
            If Confianza Then
                scsb.IntegratedSecurity = True
            Else
                scsb.UserID = Usuario
                scsb.Password = Contraseña
            End If

            ' Open throws when the server is unreachable or the login fails, and the Catch reports
            ' that; reaching the message means the connection succeeded.
            Using sqlCon As New SqlConnection(scsb.ConnectionString)
                sqlCon.Open()
                sqlCon.Close()
                MsgBox("Conexión correcta!")
            End Using
        Catch ex As Exception
            MsgBox($"btnProbar_Click: {ex.Message}")
        End Try

    End Sub

#End Region

End Class
End Namespace
