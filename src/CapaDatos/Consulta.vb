' Builds query objects for one Tabla: Consulta hands out builders, and Actualizar and Registrar
' each create a new builder and pass the given filter through Filtrar before returning it. Every
' builder inherits its own Asignaciones and Restricciones lists from ConsultaConstructor.
' ConsultaSeleccionar fills Asignaciones through Columna, which returns the same builder so that
' calls can be chained.
Namespace CapaDatos
''' <summary>
''' Clase para la creación de consultas a la base de datos.
''' </summary>
Public Class Consulta
    Inherits Base
    Public Property Tabla As Tabla

    Public Sub New(tabla As Tabla)
        Me.Tabla = tabla
    End Sub


    Public Function Insertar() As ConsultaInsertar
        Return Nothing
    End Function

    Public Function Seleccionar(filtro As Object, ParamArray columnas() As String) As ConsultaSeleccionar
        Return Nothing
    End Function

    Public Function Actualizar(filtro As Object) As ConsultaActualizar
        Dim resultado As New ConsultaActualizar()
        resultado.Filtrar(filtro)
        Return resultado
    End Function

    Public Function Registrar(filtro As Object) As ConsultaRegistrar
        Dim resultado As New ConsultaRegistrar()
        resultado.Filtrar(filtro)
        Return resultado
    End Function
End Class

Public MustInherit Class ConsultaConstructor
    Friend Property Asignaciones As New List(Of Sentencia)
    Friend Property Restricciones As New List(Of Sentencia)
    Private DiccionarioRestricciones As New Dictionary(Of Sentencia, String)

    ''' <summary>
    ''' Returns the same builder when filtros is Nothing, is an IronPython list, or has a count
    ''' below 1, with count resolved late-bound at run time. Any other input yields Nothing.
    ''' </summary>
    Public Function Filtrar(filtros As Object) As ConsultaConstructor
        If filtros Is Nothing Then Return Me
        If TypeOf filtros Is IronPython.Runtime.PythonList Then
            Return Me
        ElseIf filtros.count < 1 Then
            Return Me
        End If
        Return Nothing
    End Function
End Class

Public Class ConsultaFiltro
End Class

Public Class ConsultaSeleccionar
    Inherits ConsultaConstructor

    Public Function Columna(nombre As String) As ConsultaSeleccionar
        ' Forwards a Nothing title, so both overloads append to the same Asignaciones list.
        Return Columna(nombre, Nothing)
    End Function

    Public Function Columna(nombre As String, titulo As String) As ConsultaSeleccionar
        Asignaciones.Add(New Sentencia(nombre, titulo, Nothing))
        Return Me
    End Function
End Class

Public Class ConsultaActualizar
    Inherits ConsultaConstructor
End Class

Public Class ConsultaInsertar
    Inherits ConsultaConstructor
End Class

Public Class ConsultaRegistrar
    Inherits ConsultaConstructor
End Class
End Namespace
