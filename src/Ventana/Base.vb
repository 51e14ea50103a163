' Base window for the program's windows, adding property change notification raised on the UI
' dispatcher and helpers to run work on a new thread or on the UI thread.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows

Namespace Ventana
Public Class Base
    Inherits Window
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The event is queued with BeginInvoke, so listeners see it later; the name defaults to the
    ''' calling member.
    ''' </summary>
    Public Sub _NCP(<CallerMemberName()> Optional invocador As String = "")
        Dispatcher.BeginInvoke(Sub()
                                 RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(invocador))
                               End Sub)
    End Sub
    Public Sub _ASC(start As ThreadStart) 'asíncrona
        ' Runs start on a new thread and returns at once.
        Dim thread As New Thread(start)
        thread.Start()
    End Sub

    Public Sub _SYC(action As Action) 'Syncrona SYC(() => DoSomething())
        ' Queues the action on the UI thread and returns without waiting.
        Dispatcher.BeginInvoke(action)
    End Sub
    Public Function _SYC(Of T)(callback As Func(Of T)) As T 'Syncrona contador = SYC(() => int.Parse(txtContador.Text))
        ' Blocks until callback runs on the UI thread, then returns its value.
        Return Dispatcher.Invoke(callback)
    End Function
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
