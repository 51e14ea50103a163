' Runs a wizard-style installer window that moves a frame through three pages: welcome, databases
' and installation. The step toggles on the side and the Back/Next buttons mirror whichever page
' is currently shown. Clicks on Next advance the frame, register the servers gathered on the
' databases page, and then start the install. The installation page's finish event turns Next into
' a final exit button. frm_Navigated is the one place that resets the step marks and button state
' after each navigation, so the click handlers only navigate.
Imports GalviLin.CapaDatos
Imports GalviLin.Pagina
Imports System.Threading

Namespace Ventana
Public Class vnaInstalacion
    Inherits Base

    ''' <summary>
    ''' The three pages are created once with the window and reused, so navigating back keeps what
    ''' was entered; WithEvents lets the installation page's completion event be handled below.
    ''' </summary>
    Private WithEvents PaginaBienvenida As New pgeBinvenida
    Private WithEvents PaginaBasesDatos As New pgeBasesDatos
    Private WithEvents PaginaInstalacion As New pgeInstalacion

    Private Sub vna_Loaded(ByVal sender As Object,
                           ByVal e As System.Windows.RoutedEventArgs)
        Try
            frm.Navigate(PaginaBienvenida)
            Application.Cargando = False
            Me.Title = $"Instalador LANMELIN - {Application.TipoInstalacion}"

            ' A background thread waits one second and then marshals Activate back to the UI
            ' thread through the Dispatcher, since window methods must run on that thread; this
            ' brings the installer to the foreground after loading.
            Dim hilo As New Thread(Sub()
                                       Thread.Sleep(1000)
                                       Me.Dispatcher.Invoke(Sub()
                                                                Me.Activate()
                                                            End Sub)
                                   End Sub)
            hilo.Start()
        Catch ex As Exception
            MsgBox($"vna_Loaded: {ex.Message}")
        End Try
    End Sub

    Private Sub frm_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs)
        Try
            ' All four step marks are cleared first so that at most one ends up set, for the page
            ' now shown; Finalizar is only set by the completion handler.
            Bienvenido.IsChecked = False
            BasesDatos.IsChecked = False
            Instalacion.IsChecked = False
            Finalizar.IsChecked = False

            If frm.Content Is PaginaBienvenida Then
                Bienvenido.IsChecked = True
                btnAtras.IsEnabled = False
            End If

            If frm.Content Is PaginaBasesDatos Then
                BasesDatos.IsChecked = True
                btnAtras.IsEnabled = False
                lblSiguiente.Text = "Siguiente"
            End If

            If frm.Content Is PaginaInstalacion Then
                Instalacion.IsChecked = True
                btnAtras.IsEnabled = True
                lblSiguiente.Text = "Instalar"
            End If

        Catch ex As Exception
            MsgBox($"frm_Navigated: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Raised by the installation page when it finishes; re-enables Next, which was disabled when
    ''' the install began, and relabels it so the next click exits.
    ''' </summary>
    Private Sub PaginaInstalacion_InstalacionTerminada() Handles PaginaInstalacion.InstalacionTerminada
        Try
            Instalacion.IsChecked = False
            Finalizar.IsChecked = True
            lblSiguiente.Text = "Finalizar"
            btnSiguiente.IsEnabled = True

        Catch ex As Exception
            MsgBox($"PaginaInstalacion_InstalacionTerminada: {ex.Message}")
        End Try

    End Sub

    Private Sub btnSiguiente_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If frm.Content Is PaginaBienvenida Then
            frm.Navigate(PaginaBasesDatos)
        End If
        If frm.Content Is PaginaBasesDatos Then
            frm.Navigate(PaginaInstalacion)
            ' Registrar is called on each server collected on the databases page as the user moves
            ' on to installation.
            For Each srv As Servidor In PaginaBasesDatos.Servidores
                srv.Registrar()
            Next
        End If
        If frm.Content Is PaginaInstalacion Then
            ' The caption doubles as state: once it reads Finalizar the install has completed, and
            ' End terminates the application at once.
            If lblSiguiente.Text = "Finalizar" Then
                End
            Else
                ' Both buttons are locked while installing so the install cannot be started twice
                ' or left; the completion handler re-enables only Next.
                btnAtras.IsEnabled = False
                btnSiguiente.IsEnabled = False

                PaginaInstalacion.Instalar()
            End If
        End If

    End Sub

    Private Sub btnAtras_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If frm.Content Is PaginaInstalacion Then frm.Navigate(PaginaBasesDatos)

    End Sub

    Private Sub link_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Process.Start("http://www.proveedor-software.example")

    End Sub

End Class
End Namespace
