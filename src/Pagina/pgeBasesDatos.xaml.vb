' Lists database servers that have at least one database, and shows a legend only when none
' qualify. Servidores builds a new collection from Servidor.ServidoresBD on every read, so
' refreshing the list means raising its change notification, as the admin button does after its
' dialog closes. On load, each listed server's database view is filtered to valid entries and
' sorted by Usar descending.
Imports System.ComponentModel
Imports System.Windows
Imports GalviLin.CapaDatos

Namespace Pagina
    Public Class pgeBasesDatos
        Inherits Pagina.Base

        Public ReadOnly Property Servidores As ObjectModel.ObservableCollection(Of Servidor)
            Get
                Dim datos = Servidor.ServidoresBD
                Return New ObjectModel.ObservableCollection(Of Servidor)(datos.Where(Function(s) s.BasesDatos.Count > 0).ToList)
            End Get
        End Property

        Public ReadOnly Property LeyendaVisibilidad As Visibility
            Get
                Return If(Me.Servidores.Count > 0, Visibility.Collapsed, Visibility.Visible)
            End Get
        End Property

        Private Sub btnAdministrarBDs_Click(sender As Object, e As RoutedEventArgs)
            Dim ventana As New Ventana.vnaBasesDatos
            ventana.ShowDialog()
            ' The dialog may have changed the servers, so bindings must read both properties
            ' again. The selection is queued after those notifications, so it applies to the new list.
            Me._NCP("Servidores")
            Me._NCP("LeyendaVisibilidad")
            Me._SYC(Sub() Me.lstServidores.SelectedIndex = 0)
        End Sub

        Private Sub pge_Loaded(sender As Object, e As RoutedEventArgs)
            ' The new thread immediately queues the loop back onto the page's dispatcher, so the
            ' view setup itself runs on the UI thread after Loaded returns.
            Me._ASC(Sub()
                        Me._SYC(Sub()
                                    For Each servidor In Me.Servidores
                                        With System.Windows.Data.CollectionViewSource.GetDefaultView(servidor.BasesDatos)
                                            .Filter = Function(bd As BaseDatos) bd.Valido
                                            .SortDescriptions.Add(New SortDescription("Usar", ListSortDirection.Descending))
                                        End With
                                    Next
                                End Sub)
                    End Sub)
        End Sub
    End Class
End Namespace
