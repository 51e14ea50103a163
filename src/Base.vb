' Raises property change notifications. When a Despachador is set, the event is raised
' synchronously on that dispatcher at Send priority. Otherwise it is raised directly on the
' caller's thread.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading

Public Class Base
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Despachador As Dispatcher

    Public Sub _NCP(<CallerMemberName> Optional invocador As String = "")
        If Me.Despachador IsNot Nothing Then Me.Despachador.Invoke(DispatcherPriority.Send, New Action(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(invocador)))) : Return
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(invocador))
    End Sub
End Class
