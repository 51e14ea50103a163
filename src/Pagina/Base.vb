' Gives derived pages change notification and threading helpers, so work can start on a new thread
' and be marshalled back to the UI. Notifications and result-less actions are queued on the page's
' dispatcher without waiting. The generic overload blocks until the dispatcher returns the
' callback's value.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Controls

Namespace Pagina
    Public Class Base
        Inherits Page
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub _NCP(<CallerMemberName> Optional invocador As String = "")
            Me.Dispatcher.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(invocador)))
        End Sub

        Public Sub _ASC(start As ThreadStart)
            Dim thread As New Thread(start)
            thread.Start()
        End Sub

        Public Sub _SYC(action As Action)
            Me.Dispatcher.BeginInvoke(action)
        End Sub

        Public Function _SYC(Of T)(callback As Func(Of T)) As T
            Return Me.Dispatcher.Invoke(Of T)(callback)
        End Function

    End Class
End Namespace
