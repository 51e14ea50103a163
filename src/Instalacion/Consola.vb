Imports System.Text

Namespace Instalacion
Public Class Consola
    Inherits Base

    Sub New()
        ' The stopwatch is created but not started, so elapsed time reads zero until the first
        ' measured write.
        Medidor = New Stopwatch
    End Sub

#Region "Propiedades"
    Public Property Medidor As Stopwatch
    Public ReadOnly Property Transcurrido As String
        Get
            Dim tsb As New StringBuilder
            ' Only the minute, second and millisecond components are shown, so 65.25 seconds gives
            ' "001m 05s 250ms" and whole hours are not displayed.
            tsb.Append(Format(Me.Medidor.Elapsed.Minutes, "000m "))
            tsb.Append(Format(Me.Medidor.Elapsed.Seconds, "00s "))
            tsb.Append(Format(Me.Medidor.Elapsed.Milliseconds, "000ms"))
            Return tsb.ToString
        End Get
    End Property
    Private _Salida As New Text.StringBuilder
    Public ReadOnly Property Salida As String
        Get
            Return _Salida.ToString
        End Get
    End Property
#End Region

#Region "Métodos"
    Public Sub Limpiar()
        _Salida.Clear()
        _NCP("Salida")
    End Sub
    ''' <summary>
    ''' Escribe en la consola un mensaje
    ''' </summary>
    Public Sub Escribir(ByVal msj As Object, Optional ByVal medir As Boolean = False)
        ' A null message is written as «Nada» rather than failing.
        Dim msjs As String = If(msj Is Nothing, "«Nada»", msj.ToString)
        If medir Then
            Me.Medidor.Restart()
        End If
        _Salida.AppendLine(msjs)
        _NCP("Salida")
    End Sub
    Public Sub E(msj As Object, Optional medir As Boolean = True)
        Dim msjs As String = If(msj Is Nothing, "«Nada»", msj.ToString)
        ' Transcurrido is read before Escribir restarts the timer, so the stamp is the time since
        ' the previous measured message.
        Dim msje As String = If(medir = True, String.Format("[{0}] [e] {1}", Transcurrido, msjs), String.Format("[e] {0}", msjs))
        Escribir(msje, medir)
    End Sub
    Public Sub I(msj As Object, Optional medir As Boolean = True)
        Dim msjs As String = If(msj Is Nothing, "«Nada»", msj.ToString)
        Dim msje As String = If(medir = True, String.Format("[{0}] [i] {1}", Transcurrido, msjs), String.Format("[i] {0}", msjs))
        Escribir(msje, medir)
    End Sub
    Public Sub B(msj As Object, Optional medir As Boolean = True)
        Dim msjs As String = If(msj Is Nothing, "«Nada»", msj.ToString)
        Dim msje As String = If(medir = True, String.Format("[{0}] [i] {1}", Transcurrido, msjs), String.Format("[i] {0}", msjs))
        ' These inner writes leave medir at False, so B reads the stopwatch but never restarts it.
        Escribir("----------------------------------------")
        If medir Then
            Escribir(String.Format("[{0}]{1}", Transcurrido, vbNewLine))
        End If
        Escribir(msjs)
        Escribir(String.Format("----------------------------------------{0}", vbNewLine))
    End Sub
#End Region

End Class
End Namespace
